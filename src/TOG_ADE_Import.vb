' Imports CSV files from a configured folder by opening each one in a late-bound Excel instance
' and bulk-writing its time series into the "ADE" data source. Execute finds that data source and
' the workflow, then calls Import once per file. Import turns the header row into one node per
' column, then reads value rows in blocks until the date cell is empty, adjusting timestamps
' around the daylight-saving switches from GetSummerTimeStart and GetSummerTimeEnd. Import reports
' failure only through its returned text, and Execute uses that text to decide whether to rename
' the file or log the error.
Imports System.IO
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Activities
Imports TORTERIO.XMLStructure
Imports ADECommon

<Serializable()>
Public Class TOG_ADE_Import
    Inherits Activity

    ''' <summary>
    ''' Assigned at the start of each Execute call and excluded from serialization, so it is only
    ''' valid while Execute is running.
    ''' </summary>
    <NonSerialized()> Friend Log As log4net.ILog
#Region " DependencyProperty "

    ''' <summary>
    ''' Registered with an empty-string default, so an unset folder fails the Directory.Exists check
    ''' and is logged rather than throwing.
    ''' </summary>
    Public Shared ImportFolderProperty As DependencyProperty = DependencyProperty.Register("ImportFolder", GetType(String), GetType(TOG_ADE_Import), New PropertyMetadata(""))
    ''' <summary>
    ''' Ordner zum Importieren.
    ''' </summary>
    Public Property ImportFolder() As String
        Get
            Return CStr(Me.GetValue(TOG_ADE_Import.ImportFolderProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(TOG_ADE_Import.ImportFolderProperty, value)
        End Set
    End Property

#End Region ' DependencyProperty

    Private Sub InitializeComponent()
        Me.Name = "TOG_ADE_Import"
    End Sub


    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        ' Without the configuration service there is no data source to write to, so the activity
        ' closes without doing any work.
        Dim config As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If config Is Nothing Then
            Return ActivityExecutionStatus.Closed
        End If

        Dim data As TORTERIODataSource = config.GetOrCreateDatasource("ADE")

        ' May be Nothing; it is only needed for the error event in the catch block.
        Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

        Me.Log = log4net.LogManager.GetLogger(GetType(TOG_ADE_Import))

        Try

            If Directory.Exists(ImportFolder) Then
                Dim dir As New DirectoryInfo(ImportFolder)
                ADECommon.DataInterface.InitDataSource(data)
                ' The CSV files are processed one after another, and each call to Import opens and
                ' quits its own Excel instance.
                For Each file As FileInfo In dir.GetFiles("*.csv")
                    ' Files that already carry the _Imported suffix are skipped, compared
                    ' case-insensitively, so a file renamed in an earlier run is not imported
                    ' again.
                    If Not file.Name.ToLower.Contains("_Imported".ToLower) Then
                        ' The sheet name is the file name without its extension. The fixed
                        ' arguments select the date in column 1, the time in column 2, node keys
                        ' and names in row 4, and the first value row 5.
                        Dim strResult As String = Import(file.FullName, IO.Path.GetFileNameWithoutExtension(file.Name), 1, 2, 4, 4, 5, "Statistik")

                        ' HelpReturn stays the String.Empty instance unless an error text was
                        ' assigned, so this test means the import succeeded.
                        If strResult Is String.Empty Then
                            ' Renaming marks the file as done. A failed file keeps its name and is
                            ' tried again on the next run.
                            Dim ImportetFileName = IO.Path.Combine(file.DirectoryName, IO.Path.GetFileNameWithoutExtension(file.Name) & "_Imported" & file.Extension)
                            file.MoveTo(ImportetFileName)
                        Else
                            Me.Log.Error("Beim Import der Datei """ & IO.Path.GetFileName(file.Name) & """ sind Fehler aufgetreten!" & vbNewLine & vbNewLine & strResult)
                        End If
                    End If
                Next
            Else
                Me.Log.Error("Der Ordner """ & ImportFolder & """ wurde nicht gefunden!")
            End If


        Catch ex As Exception
            Me.Log.Error(ex.ToString(), ex)
            ' The error event needs the workflow's sender and area, so it is only raised when a
            ' workflow was found.
            If wf IsNot Nothing Then
                TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateErrorEvent(data, ex, wf.EventSenderId, wf.Bereich, wf.SubBereich)
            End If
        End Try

        ' The activity closes even when files failed, because failures are only logged and
        ' reported.
        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Returns an empty string on success, otherwise the exception texts. All writes go through a
    ''' single bulk table that is inserted once, after the last block has been read.
    ''' </summary>
    Private Function Import(ExcelPath As String, WorkSheetName As String, ColumDate As Integer, ColumTime As Integer, RowNodeName As Integer, RowNodeDisplayName As Integer, StartRow As Integer, SourceName As String) As String
        Dim ExcelSheet As Object = Nothing
        Dim LazyLoad = 100

        Dim HelpReturn As String = String.Empty

        If File.Exists(ExcelPath) Then
            Dim Excel As Object = CreateObject("Excel.Application")
            Dim ExcelBook As Object = Nothing

            Try
                ' Sheet row of the next block to read. It starts at StartRow and advances by one
                ' block per pass.
                Dim LastImportLineTime As Integer = StartRow

                ' The log source is created before the worksheet is looked up, so it also exists
                ' for files whose sheet is not found.
                Dim SourceId As Integer = ADECommon.DataInterface.CreateLogSource(SourceName, LogValueTypes.Time, "", Guid.NewGuid())

                ' Maps each sheet column number to the node whose values are in that column. The
                ' value loop uses it to route every cell to its node.
                Dim NodesInhalt As New Dictionary(Of Integer, Node)
                Dim TimeStartRow As Integer = ColumTime + 1

                Dim NodesByKey As New Dictionary(Of String, Node)
                ' Local:=True makes Excel parse the file with the local regional settings.
                ExcelBook = Excel.Workbooks.Open(ExcelPath, Format:=4, Local:=True)
                ' Excel sheet names are at most 31 characters, so a longer file name is cut to
                ' match the sheet Excel created.
                If WorkSheetName.Length > 31 Then WorkSheetName = WorkSheetName.Substring(0, 31)

                For Each sheet In Excel.Worksheets
                    If sheet.Name.ToLower = WorkSheetName.ToLower Then
                        ExcelSheet = sheet
                        Exit For
                    End If
                Next

                If ExcelSheet IsNot Nothing Then
                    Dim cellKey = ExcelSheet.Cells(RowNodeName, TimeStartRow)

                    ' Header columns are read left to right until a key cell is empty and not
                    ' filled with colour 255, so a coloured empty cell still creates a node.
                    Do While cellKey.Value IsNot Nothing Or cellKey.Interior.Color = 255
                        Dim cellName = ExcelSheet.Cells(RowNodeDisplayName, TimeStartRow)

                        Dim CurrentNode As Node
                        Dim Name As String = cellName.Value

                        Name = Name.Replace(":Zähler:", "-").Replace(":Zähler:", "Zählerstand:Value")

                        Dim strDisplayName As String = Name.Replace(" ", "")

                        ' A non-empty key cell provides the node's short name, with spaces
                        ' removed. Otherwise the display name without spaces is used.
                        If cellKey.Value IsNot Nothing Then
                            strDisplayName = cellKey.Value.ToString.Replace(" ", "")
                        End If
                        CurrentNode = New Node(SourceId, strDisplayName, Name, "", NodeTypes.Index) With {.ValueType = LogValueTypes.Time}
                        CurrentNode.NodeId = DataInterface.CreateNode(CurrentNode)
                        ' A duplicate node name throws here, which ends the import of this file
                        ' with an error text.
                        NodesByKey.Add(CurrentNode.Name, CurrentNode)

                        If Not NodesInhalt.ContainsKey(TimeStartRow) Then NodesInhalt.Add(TimeStartRow, CurrentNode)
                        TimeStartRow += 1

                        cellKey = ExcelSheet.Cells(RowNodeName, TimeStartRow)
                    Loop
                    ' After the loop the counter points one past the last node column, so it is
                    ' stepped back to serve as the right edge of the read range.
                    TimeStartRow -= 1

                    Dim SummerTimeSkipOne As Integer = 0
                    Dim SummerTimeSkipTwo As Boolean = False

                    Dim SummerTimeStart As DateTime? = Nothing
                    Dim SummerTimeEnd As DateTime? = Nothing

                    Dim tblValues As DataTable = DataInterface.BulkCreateTable()
                    Dim BulkNodes As Dictionary(Of Node, DataInterface.BulkNodeInfo) = DataInterface.BeginBulkInsert(NodesInhalt.Values)

                    ' Zähler sind nur alle 15 Minuten vorhanden.

                    Dim HasTimeOClock As Boolean = True
                    Dim HasTimeQuarter As Boolean = True
                    Dim HasTimeHalf As Boolean = True
                    Dim HasTimeQuarterToHour As Boolean = True

                    Do While Not SummerTimeSkipTwo
                        ' Reads LazyLoad + 1 rows in one call. For example, with StartRow 5 the
                        ' first block covers rows 5 to 105 and the next starts at 106. The range
                        ' runs from the date column to the last node column.
                        Dim data As Array = ExcelSheet.Range(GetExcelColumnName(ColumDate) & LastImportLineTime & ":" & GetExcelColumnName(TimeStartRow) & LastImportLineTime + LazyLoad).Value

                        For ImportId As Integer = 1 To data.GetLength(0)

                            Dim value As DateTime? = data(ImportId, 1)

                            ' An empty date cell marks the end of the data. It stops both the
                            ' current block and the outer loop.
                            If value.HasValue Then

                                ' The time cell holds an OLE date fraction, so only its hour and
                                ' minute are added to the date.
                                Dim ExcelTime As DateTime = Date.FromOADate(data(ImportId, 2))

                                Dim AddHour As Boolean = False

                                value = value.Value.AddHours(ExcelTime.Hour)
                                value = value.Value.AddMinutes(ExcelTime.Minute)

                                ' The switch times are computed again when the year changes, and
                                ' the duplicate flags are reset for the new year.
                                If Not SummerTimeSkipOne = value.Value.Year Or SummerTimeSkipOne = 0 Then
                                    SummerTimeSkipOne = value.Value.Year
                                    ' The spring switch is matched at 01:45 on the last Sunday of
                                    ' March.
                                    SummerTimeStart = GetSummerTimeStart(value.Value.Year).AddHours(1).AddMinutes(45)
                                    SummerTimeEnd = GetSummerTimeEnd(value.Value.Year).AddHours(2)

                                    HasTimeOClock = True
                                    HasTimeQuarter = True
                                    HasTimeHalf = True
                                    HasTimeQuarterToHour = True
                                End If

                                If SummerTimeStart = value Then
                                    AddHour = True
                                End If

                                ' In the repeated autumn hour, each of 02:00, 02:15, 02:30 and
                                ' 02:45 is imported only the first time it appears. The flags
                                ' below record which ones have been seen, and later rows with the
                                ' same timestamp are dropped.
                                If (HasTimeOClock Or value <> SummerTimeEnd) And (HasTimeQuarter Or value <> SummerTimeEnd.Value.AddMinutes(15)) And (HasTimeHalf Or value <> SummerTimeEnd.Value.AddMinutes(30)) And (HasTimeQuarterToHour Or value <> SummerTimeEnd.Value.AddMinutes(45)) Then
                                    If value = SummerTimeEnd Then
                                        HasTimeOClock = False
                                    End If
                                    If value = SummerTimeEnd.Value.AddMinutes(15) Then
                                        HasTimeQuarter = False
                                    End If

                                    If value = SummerTimeEnd.Value.AddMinutes(30) Then
                                        HasTimeHalf = False
                                    End If

                                    If value = SummerTimeEnd.Value.AddMinutes(45) Then
                                        HasTimeQuarterToHour = False
                                    End If
                                    ' Columns 1 and 2 of the block are the date and the time, so
                                    ' node values start at column 3. Because the range starts at
                                    ' column 1, each array column equals its sheet column.
                                    For col As Integer = 3 To data.GetLength(1)
                                        Dim vNode As Single = data(ImportId, col)
                                        Dim CurrentNode As Node = NodesInhalt(col)

                                        If CurrentNode IsNot Nothing Then
                                            ' Each node keeps its own running sequence number
                                            ' across all blocks.
                                            BulkNodes(CurrentNode).Sequence += 1
                                            Dim RowSequence As Integer = BulkNodes(CurrentNode).Sequence
                                            DataInterface.BulkCreateRow(tblValues, CurrentNode.SourceId, CurrentNode.NodeId, RowSequence, vNode, value.Value)

                                            ' At the spring switch the same value is also written
                                            ' for the four following quarter-hours, and the node's
                                            ' sequence is moved past them.
                                            If AddHour Then
                                                DataInterface.BulkCreateRow(tblValues, CurrentNode.SourceId, CurrentNode.NodeId, RowSequence + 1, vNode, value.Value.AddMinutes(15))
                                                DataInterface.BulkCreateRow(tblValues, CurrentNode.SourceId, CurrentNode.NodeId, RowSequence + 2, vNode, value.Value.AddMinutes(30))
                                                DataInterface.BulkCreateRow(tblValues, CurrentNode.SourceId, CurrentNode.NodeId, RowSequence + 3, vNode, value.Value.AddMinutes(45))
                                                DataInterface.BulkCreateRow(tblValues, CurrentNode.SourceId, CurrentNode.NodeId, RowSequence + 4, vNode, value.Value.AddHours(1))
                                                BulkNodes(CurrentNode).Sequence += 4
                                            End If
                                        End If
                                    Next
                                End If
                            Else

                                'hier Endung
                                SummerTimeSkipTwo = True
                                Exit For

                            End If

                        Next

                        ' Moves past the LazyLoad + 1 rows just read.
                        LastImportLineTime += 1 + LazyLoad
                    Loop

                    ' The rows of all blocks are inserted in a single call.
                    DataInterface.BulkInsert(tblValues.TableName, tblValues)
                End If
            Catch ex As Exception
                HelpReturn = ex.ToString

            Finally
                ' Closes the workbook without saving and quits Excel even after an error, so no
                ' Excel process is left running.
                If ExcelBook IsNot Nothing Then
                    ExcelBook.Close(False)
                End If
                If Excel IsNot Nothing Then
                    Excel.Quit()

                End If
                Try
                    ' Errors from ending the bulk insert are added to any import error instead of
                    ' replacing it.
                    DataInterface.EndBulkInsert()
                Catch ex As Exception
                    HelpReturn &= vbNewLine & vbNewLine & ex.ToString()
                End Try

            End Try
        End If

        Return HelpReturn
    End Function

    Public Shared Function GetSummerTimeStart(Year As Integer) As DateTime
        ' Searches back from 31 March for the nearest Sunday. For example, if the 31st is a
        ' Thursday, i = 4 lands on Sunday the 27th.
        Dim ReturnDate As New DateTime(Year, 3, 31)

        For i As Integer = 0 To 6
            Dim SearchDate As Date = ReturnDate.AddDays(-i)
            If SearchDate.DayOfWeek = DayOfWeek.Sunday Then
                ReturnDate = SearchDate
                Exit For
            End If
        Next

        Return ReturnDate
    End Function

    Public Shared Function GetSummerTimeEnd(Year As Integer) As DateTime
        ' Same search as for March, starting at 31 October, so the result is the last Sunday of
        ' October at midnight.
        Dim ReturnDate As New DateTime(Year, 10, 31)

        For i As Integer = 0 To 6
            Dim SearchDate As Date = ReturnDate.AddDays(-i)
            If SearchDate.DayOfWeek = DayOfWeek.Sunday Then
                ReturnDate = SearchDate
                Exit For
            End If
        Next

        Return ReturnDate
    End Function

    ''' <summary>
    ''' Converts a 1-based column number to Excel letters, counting in base 26 with no zero digit.
    ''' For 28, modulo 1 gives "B", the dividend becomes 1, then modulo 0 gives "A", so the result
    ''' is "AB". For 26 the result is "Z". Zero or a negative number gives an empty string.
    ''' </summary>
    Private Function GetExcelColumnName(ColNum As Integer) As String
        Dim dividend As Integer = ColNum
        Dim modulo As Integer
        Dim columnName As String = ""

        While dividend > 0
            modulo = (dividend - 1) Mod 26
            columnName = Chr(65 + modulo) & columnName
            dividend = CInt(Int((dividend - modulo) / 26))
        End While

        Return columnName
    End Function
End Class
