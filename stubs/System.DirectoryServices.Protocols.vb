' Stand-in for System.DirectoryServices.Protocols, whose Mono assembly is an empty shell (every
' call throws NotImplementedException): the members LDAPHelper calls, handing on to OpenLDAP's
' client library (Debian's libldap, as .NET does on Linux). Simple bind with the given
' credentials; Negotiate (Kerberos) is not available here and fails at Bind like a refused bind.
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates

Namespace System.DirectoryServices.Protocols

    Public Enum AuthType
        Anonymous = 0
        Basic = 1
        Negotiate = 2
    End Enum

    Public Enum SearchScope
        Base = 0
        OneLevel = 1
        Subtree = 2
    End Enum

    Public Delegate Function VerifyServerCertificateCallback(connection As LdapConnection, certificate As X509Certificate) As Boolean
    Public Delegate Function QueryClientCertificateCallback(connection As LdapConnection, trustedCAs As Byte()()) As X509Certificate

    Partial Public Class LdapException
        Inherits Exception
        Public ReadOnly Property ErrorCode As Integer
        Public Sub New(code As Integer, message As String)
            MyBase.New(message)
            ErrorCode = code
        End Sub
    End Class

    Partial Public Class LdapDirectoryIdentifier
        Public ReadOnly Property Server As String
        Public ReadOnly Property Port As Integer
        Public Sub New(server As String, port As Integer)
            Me.Server = server
            Me.Port = port
        End Sub
    End Class

    Partial Public Class LdapSessionOptions
        Public Property ProtocolVersion As Integer = 3
        Public Property SecureSocketLayer As Boolean
        ''' <summary>
        ''' Neither callback is ever called in this stub, so TLS certificates are checked only by
        ''' libldap's own settings, whereas .NET calls VerifyServerCertificate to decide whether a
        ''' server certificate is accepted.
        ''' </summary>
        Public Property VerifyServerCertificate As VerifyServerCertificateCallback
        Public Property QueryClientCertificate As QueryClientCertificateCallback
    End Class

    Public MustInherit Class DirectoryRequest
    End Class

    Public MustInherit Class DirectoryResponse
    End Class

    Partial Public Class SearchRequest
        Inherits DirectoryRequest
        Public Property DistinguishedName As String
        Public Property Filter As String
        Public Property Scope As SearchScope
        Public Property Attributes As String()
        Public Sub New(distinguishedName As String, ldapFilter As String, searchScope As SearchScope, ParamArray attributeList As String())
            Me.DistinguishedName = distinguishedName
            Filter = ldapFilter
            Scope = searchScope
            Attributes = attributeList
        End Sub
    End Class

    ''' <summary>The values of one attribute (text).</summary>
    Partial Public Class DirectoryAttribute
        Inherits CollectionBase
        Public ReadOnly Property Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Default Public ReadOnly Property Item(index As Integer) As Object
            Get
                Return List(index)
            End Get
        End Property
        Friend Sub Add(value As String)
            List.Add(value)
        End Sub
    End Class

    Partial Public Class SearchResultAttributeCollection
        Inherits DictionaryBase
        Default Public ReadOnly Property Item(attributeName As String) As DirectoryAttribute
            Get
                ' Lookup uses the name exactly as given and is case-sensitive here, whereas .NET
                ' lowercases attribute names both when it stores them and when it looks them up,
                ' so a different casing finds the attribute there but gives Nothing here.
                Return CType(Dictionary(attributeName), DirectoryAttribute)
            End Get
        End Property
        Public ReadOnly Property AttributeNames As ICollection
            Get
                Return Dictionary.Keys
            End Get
        End Property
        Friend Sub Add(attribute As DirectoryAttribute)
            Dictionary.Add(attribute.Name, attribute)
        End Sub
    End Class

    Partial Public Class SearchResultEntry
        Public ReadOnly Property DistinguishedName As String
        Public ReadOnly Property Attributes As New SearchResultAttributeCollection()
        Friend Sub New(dn As String)
            DistinguishedName = dn
        End Sub
    End Class

    Partial Public Class SearchResponse
        Inherits DirectoryResponse
        Public ReadOnly Property Entries As New List(Of SearchResultEntry)
    End Class

    Partial Public Class LdapConnection
        Implements IDisposable

        Private ReadOnly m_Identifier As LdapDirectoryIdentifier
        Private ReadOnly m_AuthType As AuthType
        Private m_Ld As IntPtr = IntPtr.Zero

        Public Property Credential As NetworkCredential
        Public ReadOnly Property SessionOptions As New LdapSessionOptions()

        Public Sub New(identifier As LdapDirectoryIdentifier, credential As NetworkCredential, authType As AuthType)
            m_Identifier = identifier
            Me.Credential = credential
            m_AuthType = authType
        End Sub

        Public Sub Bind()
            Dim uri As String = If(SessionOptions.SecureSocketLayer, "ldaps://", "ldap://") & m_Identifier.Server & ":" & m_Identifier.Port
            Release()
            Check(Native.ldap_initialize(m_Ld, uri))
            Dim version As Integer = SessionOptions.ProtocolVersion
            Check(Native.ldap_set_option(m_Ld, &H11, version))
            If m_AuthType = AuthType.Negotiate Then
                Throw New LdapException(7, "Negotiate (Kerberos) bind to " & uri & " is not available on this machine")
            End If
            Dim user As String = If(Credential Is Nothing, Nothing, Credential.UserName)
            Dim password As String = If(Credential Is Nothing, Nothing, Credential.Password)
            Check(Native.ldap_simple_bind_s(m_Ld, user, password))
        End Sub

        Public Function SendRequest(request As DirectoryRequest) As DirectoryResponse
            ' Only SearchRequest is handled in this stub; any other DirectoryRequest fails this
            ' cast with InvalidCastException, whereas .NET also sends add, modify, delete and
            ' other requests.
            Dim search As SearchRequest = DirectCast(request, SearchRequest)
            If m_Ld = IntPtr.Zero Then Bind()
            Dim res As IntPtr = IntPtr.Zero
            Try
                ' The attribute list of the request is not passed on (attrs is IntPtr.Zero), so
                ' the server returns every user attribute of each entry, whereas .NET asks only
                ' for the attributes named in SearchRequest.Attributes.
                Check(Native.ldap_search_ext_s(m_Ld, search.DistinguishedName, CInt(search.Scope), search.Filter, IntPtr.Zero, 0, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, 0, res))
                Dim response As New SearchResponse()
                Dim entry As IntPtr = Native.ldap_first_entry(m_Ld, res)
                While entry <> IntPtr.Zero
                    Dim dnPtr As IntPtr = Native.ldap_get_dn(m_Ld, entry)
                    Dim result As New SearchResultEntry(Utf8(dnPtr))
                    Native.ldap_memfree(dnPtr)
                    Dim ber As IntPtr = IntPtr.Zero
                    Dim attrPtr As IntPtr = Native.ldap_first_attribute(m_Ld, entry, ber)
                    While attrPtr <> IntPtr.Zero
                        Dim name As String = Utf8(attrPtr)
                        Dim attribute As New DirectoryAttribute(name)
                        Dim values As IntPtr = Native.ldap_get_values_len(m_Ld, entry, name)
                        If values <> IntPtr.Zero Then
                            Dim i As Integer = 0
                            Dim bv As IntPtr = Marshal.ReadIntPtr(values, 0)
                            While bv <> IntPtr.Zero
                                Dim length As Integer = CInt(Marshal.ReadInt64(bv, 0))
                                Dim bytes(length - 1) As Byte
                                Marshal.Copy(Marshal.ReadIntPtr(bv, 8), bytes, 0, length)
                                ' Every value becomes a string here, and bytes that are not valid
                                ' UTF-8 turn into replacement characters, whereas .NET's
                                ' DirectoryAttribute gives back the raw byte array when a value
                                ' does not decode as UTF-8.
                                attribute.Add(Text.Encoding.UTF8.GetString(bytes))
                                i += 1
                                bv = Marshal.ReadIntPtr(values, i * IntPtr.Size)
                            End While
                            Native.ldap_value_free_len(values)
                        End If
                        result.Attributes.Add(attribute)
                        Native.ldap_memfree(attrPtr)
                        attrPtr = Native.ldap_next_attribute(m_Ld, entry, ber)
                    End While
                    If ber <> IntPtr.Zero Then Native.ber_free(ber, 0)
                    response.Entries.Add(result)
                    entry = Native.ldap_next_entry(m_Ld, entry)
                End While
                Return response
            Finally
                If res <> IntPtr.Zero Then Native.ldap_msgfree(res)
            End Try
        End Function

        Private Shared Function Utf8(p As IntPtr) As String
            If p = IntPtr.Zero Then Return Nothing
            Dim length As Integer = 0
            While Marshal.ReadByte(p, length) <> 0
                length += 1
            End While
            Dim bytes(length - 1) As Byte
            Marshal.Copy(p, bytes, 0, length)
            Return Text.Encoding.UTF8.GetString(bytes)
        End Function

        Private Shared Sub Check(rc As Integer)
            If rc <> 0 Then Throw New LdapException(rc, Marshal.PtrToStringAnsi(Native.ldap_err2string(rc)))
        End Sub

        Private Sub Release()
            If m_Ld <> IntPtr.Zero Then
                Native.ldap_unbind_ext_s(m_Ld, IntPtr.Zero, IntPtr.Zero)
                m_Ld = IntPtr.Zero
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Release()
        End Sub

        Private NotInheritable Class Native
            Private Const LdapLib As String = "libldap-2.5.so.0"
            <DllImport(LdapLib)> Friend Shared Function ldap_initialize(ByRef ld As IntPtr, uri As String) As Integer
            End Function
            <DllImport(LdapLib)> Friend Shared Function ldap_set_option(ld As IntPtr, opt As Integer, ByRef value As Integer) As Integer
            End Function
            <DllImport(LdapLib)> Friend Shared Function ldap_simple_bind_s(ld As IntPtr, who As String, passwd As String) As Integer
            End Function
            <DllImport(LdapLib)> Friend Shared Function ldap_search_ext_s(ld As IntPtr, base As String, scope As Integer, filter As String, attrs As IntPtr, attrsonly As Integer, serverctrls As IntPtr, clientctrls As IntPtr, timeout As IntPtr, sizelimit As Integer, ByRef res As IntPtr) As Integer
            End Function
            <DllImport(LdapLib)> Friend Shared Function ldap_first_entry(ld As IntPtr, res As IntPtr) As IntPtr
            End Function
            <DllImport(LdapLib)> Friend Shared Function ldap_next_entry(ld As IntPtr, entry As IntPtr) As IntPtr
            End Function
            <DllImport(LdapLib)> Friend Shared Function ldap_get_dn(ld As IntPtr, entry As IntPtr) As IntPtr
            End Function
            <DllImport(LdapLib)> Friend Shared Function ldap_first_attribute(ld As IntPtr, entry As IntPtr, ByRef ber As IntPtr) As IntPtr
            End Function
            <DllImport(LdapLib)> Friend Shared Function ldap_next_attribute(ld As IntPtr, entry As IntPtr, ber As IntPtr) As IntPtr
            End Function
            <DllImport(LdapLib)> Friend Shared Function ldap_get_values_len(ld As IntPtr, entry As IntPtr, attr As String) As IntPtr
            End Function
            <DllImport(LdapLib)> Friend Shared Sub ldap_value_free_len(values As IntPtr)
            End Sub
            <DllImport(LdapLib)> Friend Shared Sub ldap_memfree(p As IntPtr)
            End Sub
            <DllImport(LdapLib)> Friend Shared Function ldap_msgfree(res As IntPtr) As Integer
            End Function
            <DllImport(LdapLib)> Friend Shared Function ldap_unbind_ext_s(ld As IntPtr, sctrls As IntPtr, cctrls As IntPtr) As Integer
            End Function
            <DllImport(LdapLib)> Friend Shared Function ldap_err2string(rc As Integer) As IntPtr
            End Function
            <DllImport("liblber-2.5.so.0")> Friend Shared Sub ber_free(ber As IntPtr, freebuf As Integer)
            End Sub
        End Class
    End Class

End Namespace
