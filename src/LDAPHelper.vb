' Connects to an LDAP directory, runs an objectClass search and copies the results into a newly
' recreated database table whose columns are all NVARCHAR(max). The bound connection from
' GetLDAPConnection goes to SearchLDAP, and its SearchResponse goes to WriteRespose2Table. That
' method flattens each entry into a row holding the full DN, one column per DN component and one
' per attribute, then inserts the rows with parameters. Rows of an optional LDAPConfig table,
' matched by column name, let LDAPConfigItem Base64-encode or decode values before they are
' written.
Imports System.DirectoryServices.Protocols
Imports System.Net
Imports TORTERIO.XMLStructure

Public Class LDAPHelper

    ''' <summary>
    ''' Binds before returning, so wrong credentials or an unreachable server surface here as an
    ''' exception rather than on the first search.
    ''' </summary>
    Public Shared Function GetLDAPConnection(Server As String, Port As Integer, useSSL As Boolean, useServiceAccount As Boolean, User As String, Pwd As String) As LdapConnection

        Dim cn As LdapConnection

        If useServiceAccount Then
            ' Negotiate with no credential authenticates as the identity of the running process,
            ' and User and Pwd are ignored.
            cn = New LdapConnection(New LdapDirectoryIdentifier(Server, Port), Nothing, AuthType.Negotiate)

        Else
            cn = New LdapConnection(New LdapDirectoryIdentifier(Server, Port), Nothing, AuthType.Basic)
            cn.Credential = New NetworkCredential(User, Pwd)
        End If

        ' Requests LDAP protocol version 3.
        cn.SessionOptions.ProtocolVersion = 3
        cn.SessionOptions.SecureSocketLayer = useSSL
        ' Server certificates are checked by VerServer, and no client certificate is offered
        ' (QuerClient).
        cn.SessionOptions.VerifyServerCertificate = New VerifyServerCertificateCallback(AddressOf VerServer)
        cn.SessionOptions.QueryClientCertificate = New QueryClientCertificateCallback(AddressOf QuerClient)

        cn.Bind()

        Return cn

    End Function

    ''' <summary>
    ''' Accepts the server certificate only when an X509 chain can be built for it with default
    ''' chain settings; a missing certificate is rejected.
    ''' </summary>
    Private Shared Function VerServer(cn As LdapConnection, cer As System.Security.Cryptography.X509Certificates.X509Certificate) As Boolean
        If cer Is Nothing Then Return False
        Using cert2 As New System.Security.Cryptography.X509Certificates.X509Certificate2(cer)
            Using chain As New System.Security.Cryptography.X509Certificates.X509Chain()
                Return chain.Build(cert2)
            End Using
        End Using
    End Function
    Private Shared Function QuerClient(cn As LdapConnection, CA As Byte()()) As System.Security.Cryptography.X509Certificates.X509Certificate
        Return Nothing
    End Function
    ''' <summary>
    ''' Wraps a name in brackets and doubles any "]", so "a]b" becomes "[a]]b]" and the name cannot
    ''' end the identifier early.
    ''' </summary>
    Private Shared Function QuoteColumnName(name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function
    Public Shared Function SearchLDAP(cn As LdapConnection, dn As String, scope As SearchScope, ItemClassFilter As String) As SearchResponse
        ' An empty filter becomes "(objectClass=*)", which matches every entry; with a Nothing
        ' attribute list the server returns all attributes.
        If ItemClassFilter = String.Empty Then ItemClassFilter = "*"
        Dim s As New SearchRequest(dn, "(objectClass=" & ItemClassFilter & ")", scope, Nothing)
        Return CType(cn.SendRequest(s), SearchResponse)

    End Function
    Public Shared Sub WriteRespose2Table(ds As TORTERIODataSource, Response As SearchResponse, tableName As String)

        ' Response 2 Table load in memory
        Dim dt As New DataTable
        dt.Columns.Add("TORTERIO_LDAP_DN", GetType(String))
        For Each re As SearchResultEntry In Response.Entries
            ' Split only on commas not escaped by a backslash, so "CN=Doe\, John" stays one part.
            Dim DnParts() As String = System.Text.RegularExpressions.Regex.Split(re.DistinguishedName, "(?<=(?:^|[^\\])(?:\\\\)*),")
            ' Entries can have different DN depths and attribute sets, so columns are added as
            ' they first appear; rows added earlier hold DBNull in columns added later.
            For i As Integer = 0 To DnParts.Length - 1
                If Not dt.Columns.Contains("TORTERIO_DNPART" & i) Then dt.Columns.Add("TORTERIO_DNPART" & i, GetType(String))
            Next
            For Each tmp As String In re.Attributes.AttributeNames
                If Not dt.Columns.Contains(tmp) Then dt.Columns.Add(tmp, GetType(String))
            Next
            Dim dr As DataRow = dt.NewRow
            dr.Item("TORTERIO_LDAP_DN") = re.DistinguishedName

            For i As Integer = 0 To DnParts.Length - 1
                ' Keeps the text after the first "=", so "OU=Sales" becomes "Sales"; a part
                ' without "=" gives IndexOf -1, plus 1 is 0, and the whole part is kept.
                dr.Item("TORTERIO_DNPART" & i) = DnParts(i).Substring(DnParts(i).IndexOf("=") + 1)
            Next
            For Each attr As String In re.Attributes.AttributeNames
                Dim values As String = ""
                For i As Integer = 0 To CType(re.Attributes(attr), ICollection).Count - 1
                    Dim v As Object = re.Attributes(attr)(i)
                    ' Multi-valued attributes are joined with ";", and binary values are stored as
                    ' Base64 text.
                    values &= If(TypeOf v Is Byte(), Convert.ToBase64String(CType(v, Byte())), v.ToString) & ";"
                Next

                dr.Item(attr) = values.TrimEnd(";")
            Next
            dt.Rows.Add(dr)

        Next

        ' Prepare Table to insert
        Dim sql_Create As String = "CREATE TABLE " & QuoteColumnName(tableName) & " (" & vbNewLine
        For Each c As DataColumn In dt.Columns
            sql_Create &= QuoteColumnName(c.ColumnName) & " NVARCHAR(max),"
        Next
        sql_Create = sql_Create.TrimEnd(",") & " )"

        LogHandler.LogInfo(GetType(LDAPHelper), "LDAP Import Table Create Begin" & vbNewLine & sql_Create)
        ' Dropping any existing table first lets the new table match the columns of the current
        ' search result.
        ds.ExcecuteNonQuery("if exists( select name from sys.tables where name=@tablename ) drop table " & QuoteColumnName(tableName), New System.Data.Common.DbParameter() {ds.GetNewParameter("@tablename", tableName)})
        ds.ExcecuteNonQuery(sql_Create)

        LogHandler.LogInfo(GetType(LDAPHelper), "LDAP Import Table Created")

        ' LDAP Config read
        Dim LDAPConfig As DataTable = ds.RunQuery("IF EXISTS (select name from sys.tables where name='LDAPConfig') SELECT * FROM LDAPConfig")
        Dim lConfig As New Dictionary(Of String, LDAPConfigItem)
        ' Config names are stored lowercased, so lookups ignore case, and two config rows whose
        ' names differ only in case make Add throw.
        For Each ce In LDAPConfig.Rows
            Dim cci As New LDAPConfigItem(ce("Type"), ce("Name"), ce("Value"))
            lConfig.Add(cci.Name.ToLower, cci)
        Next

        Dim sql_InsertStat As String = "INSERT INTO " & QuoteColumnName(tableName) & " ("
        Dim sql_InsertValues As String = " VALUES ("
        For Each c As DataColumn In dt.Columns
            sql_InsertStat &= QuoteColumnName(c.ColumnName) & ","
            ' Each value parameter is named after its column ordinal, so "@P0" belongs to column
            ' 0, matching the parameters built per row below.
            sql_InsertValues &= "@P" & c.Ordinal & ","
        Next
        sql_InsertStat = sql_InsertStat.TrimEnd(",") & " ) "
        sql_InsertValues = sql_InsertValues.TrimEnd(",") & " ) "
        Dim sql_Insert As String = sql_InsertStat & sql_InsertValues

        LogHandler.LogInfo(GetType(LDAPHelper), "LDAP Import SQL: " & vbNewLine & sql_Insert)


        For Each row As DataRow In dt.Rows
            Dim dbParameter As New List(Of System.Data.Common.DbParameter)
            For Each c As DataColumn In dt.Columns
                ' ToString turns DBNull from columns an entry lacks into an empty string, so those
                ' cells are inserted as "" and not NULL.
                Dim tv As Object = row(c.ColumnName).ToString
                If lConfig.ContainsKey(c.ColumnName.ToLower) Then tv = lConfig.Item(c.ColumnName.ToLower).DoFieldConfig(tv)
                Dim tmpstring As String = (If(tv Is Nothing, "", tv.ToString))
                dbParameter.Add(ds.GetNewParameter("@P" & c.Ordinal & "", tmpstring))
            Next
            ds.ExcecuteNonQuery(sql_Insert, dbParameter.ToArray)
        Next

    End Sub

    Public Class LDAPConfigItem

        Private m_Type As String
        Private m_Name As String
        Private m_Value As String
        Sub New(Type As String, Name As String, Value As String)
            m_Type = Type
            m_Name = Name
            m_Value = Value
        End Sub

        Public ReadOnly Property Type As String
            Get
                Return m_Type
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return m_Name
            End Get
        End Property
        Public ReadOnly Property Value As String
            Get
                Return m_Value
            End Get
        End Property

        ''' <summary>
        ''' Acts only for Type "FieldConvert" with Value "Base64Encode" or "Base64Decode", ignoring
        ''' case, and uses ASCII for the byte conversion. Any other config returns the input
        ''' unchanged.
        ''' </summary>
        Public Function DoFieldConfig(Value As Object) As Object
            Try
                If (m_Type.ToLower = "FieldConvert".ToLower) Then

                    Select Case m_Value.ToLower
                        Case "Base64Encode".ToLower
                            Return Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Value.ToString))
                        Case "Base64Decode".ToLower
                            Return System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(Value.ToString))
                    End Select

                End If
            Catch ex As Exception
                ' A failed conversion, such as invalid Base64 text, is logged, and the original
                ' value is still returned, so the row is inserted anyway.
                LogHandler.LogError(GetType(LDAPHelper), "DoFieldConfig: " & Name & " " & Value & " " & Type & vbNewLine & ex.ToString)
            End Try
            Return Value
        End Function
    End Class

End Class
