' Loads a delimited text file into a database table as a workflow activity step. Execute opens a
' transaction on the "FM" data source and can first empty the target table. It uses the file's
' first record as column names, creating the table with one nvarchar(max) column per non-empty
' name if the table is missing. Each later record becomes one parameterised insert through a
' single reused insert manager. The commit follows the last record, and any exception rolls back
' and is rethrown.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.IO
Imports System.Linq
Imports System.Data
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports System.Text

<Serializable()> _
    Public Class CsvToTable
        Inherits Activity
        Public Shared FileNameProperty As DependencyProperty = DependencyProperty.Register("FileName", GetType(String), GetType(CsvToTable))
        Public Property FileName() As String
            Get
                Return CType(Me.GetValue(CsvToTable.FileNameProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(CsvToTable.FileNameProperty, value)
            End Set
        End Property


        Public Shared DelimiterProperty As DependencyProperty = DependencyProperty.Register("Delimiter", GetType(String), GetType(CsvToTable))
        Public Property Delimiter() As String
            Get
                Return CType(Me.GetValue(CsvToTable.DelimiterProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(CsvToTable.DelimiterProperty, value)
            End Set
        End Property

        Public Shared TableNameProperty As DependencyProperty = DependencyProperty.Register("TableName", GetType(String), GetType(CsvToTable))
        Public Property TableName() As String
            Get
                Return CType(Me.GetValue(CsvToTable.TableNameProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(CsvToTable.TableNameProperty, value)
            End Set
        End Property

        Public Shared TextQualifierProperty As DependencyProperty = DependencyProperty.Register("TextQualifier", GetType(String), GetType(CsvToTable))
        Public Property TextQualifier() As String
            Get
                Return CType(Me.GetValue(CsvToTable.TextQualifierProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(CsvToTable.TextQualifierProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True, so unless a workflow turns it off each run replaces the table's rows
        ''' instead of appending to them.
        ''' </summary>
        Public Shared ClearTableBeforeInsertProperty As DependencyProperty = DependencyProperty.Register("ClearTableBeforeInsert", GetType(Boolean), GetType(CsvToTable), New PropertyMetadata(True))
        Public Property ClearTableBeforeInsert() As Boolean
            Get
                Return CType(Me.GetValue(CsvToTable.ClearTableBeforeInsertProperty), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me.SetValue(CsvToTable.ClearTableBeforeInsertProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to "iso-8859-1"; an empty string makes Execute detect the encoding instead,
        ''' falling back to the system default.
        ''' </summary>
        Public Shared FileInputEncodingProperty As DependencyProperty = DependencyProperty.Register("FileInputEncoding", GetType(String), GetType(CsvToTable), New PropertyMetadata("iso-8859-1"))
        Public Property FileInputEncoding() As String
            Get
                Return CType(Me.GetValue(CsvToTable.FileInputEncodingProperty), String)
            End Get
            Set(ByVal value As String)
                Me.SetValue(CsvToTable.FileInputEncodingProperty, value)
            End Set
        End Property


        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub


        ''' <summary>
        ''' Returns Closed on every path, so the activity finishes within this one call. A missing
        ''' configuration service, "FM" data source or input file ends it quietly without touching
        ''' the database.
        ''' </summary>
        Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
            Dim cs As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
            If cs Is Nothing Then Return ActivityExecutionStatus.Closed

            Dim ds As TORTERIODataSource = cs.GetOrCreateDatasource("FM")
            If ds Is Nothing Then Return ActivityExecutionStatus.Closed
            If Not File.Exists(Me.FileName) Then Return ActivityExecutionStatus.Closed
            Try

                ds.BeginTransaction()
                If Me.ClearTableBeforeInsert Then
                    ' The delete runs after BeginTransaction but before the file is parsed, so an
                    ' empty file still commits with the table emptied.
                    If FMCommon.ExistsDbObject(ds, TableName) Then ds.ExcecuteNonQuery("delete from " & TableName)
                End If
                Dim enc As Encoding
                enc = Encoding.Default

                Dim doTrimColumnNames As Boolean = False
                ' The third TextFieldParser argument is detectEncoding. With an empty setting the
                ' parser looks for a byte order mark and otherwise uses Encoding.Default. With a
                ' named encoding detection is off, and an unknown name makes GetEncoding throw
                ' into the Catch.
                If Me.FileInputEncoding = String.Empty Then doTrimColumnNames = True

                If Me.FileInputEncoding <> String.Empty Then
                    enc = Encoding.GetEncoding(FileInputEncoding)
                End If
                Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(FileName, enc, doTrimColumnNames)
                    MyReader.Delimiters = New String() {Me.Delimiter}
                    ' Only whether TextQualifier is empty is checked; its characters are never
                    ' handed to the parser.
                    If TextQualifier <> String.Empty Then
                        MyReader.HasFieldsEnclosedInQuotes = True
                    End If

                    Dim isFirstLine As Boolean = True
                    Dim im As New InsertUpateManager(ds, TableName)
                    Dim cols As String() = Nothing
                    While Not MyReader.EndOfData
                        If isFirstLine Then
                            isFirstLine = False
                            cols = MyReader.ReadFields()

                            ' The header is read even when the table exists, because cols also
                            ' maps fields to columns for every later insert.
                            If Not FMCommon.ExistsDbObject(ds, TableName) Then
                                Dim sCreate As String = "CREATE TABLE " & TableName & "("


                                For i As Integer = 0 To cols.Length - 1
                                    ' Empty header cells get no column, and "]" is doubled so a
                                    ' name stays inside its brackets: a header "a]b" becomes
                                    ' [a]]b].
                                    If cols(i) <> String.Empty Then sCreate = sCreate & vbCrLf & "[" & cols(i).Replace("]", "]]") & "] [nvarchar](max) NULL,"
                                Next
                                ' Drops the comma after the last column; headers {"Id","","Name"}
                                ' give CREATE TABLE T( [Id] [nvarchar](max) NULL, [Name]
                                ' [nvarchar](max) NULL), each column on its own line.
                                sCreate = sCreate.TrimEnd(CChar(",")) & ")"

                                ds.ExcecuteNonQuery(sCreate)
                            End If
                        Else
                            Dim newFields As String() = MyReader.ReadFields()

                            ' The manager is shared by all records, so its parameters are cleared
                            ' first to keep one row's values from piling onto the next.
                            im.DataParameters.Clear()
                            For i As Integer = 0 To cols.Length - 1
                                ' Parameter names keep the header index, so {"Id","","Name"}
                                ' yields param0 and param2. A record shorter than the header
                                ' throws IndexOutOfRangeException and rolls back the whole file,
                                ' while extra fields are ignored.
                                If cols(i) <> String.Empty Then im.AddDataParameter(cols(i), "param" & i, newFields(i))
                            Next
                            im.PerformInsert()
                        End If
                    End While

                End Using
                ds.CommitTransaction()

            Catch ex As Exception
                ds.RollbackTransaction()
                Throw ex
            End Try

            Return ActivityExecutionStatus.Closed


        End Function
    End Class
