' Workflow activity that decrypts the Data string with AESCrypto.DecryptByPassword, using Password
' and Salt, and writes the plain text to Result. Execute acts only when all three inputs are
' non-empty and finishes synchronously.
Imports System.Workflow.ComponentModel

<Serializable()>
Public Class Decrypt
    Inherits System.Workflow.ComponentModel.Activity
    
    ' 23.04.2013 Init
    ' AESCrypto Implementierung


#Region "Dependency Properties"

#Region "Data"

    ''' <summary>
    ''' Daten oder Basissteuerungselement der Task
    ''' </summary>
    Public Shared DataProperty As DependencyProperty = DependencyProperty.Register("Data", GetType(System.String), GetType(Decrypt))

    ''' <summary>
    ''' Daten oder Basissteuerungselement der Task
    ''' </summary>
    Public Property Data() As System.String
        Get
            ' All four properties are plain strings stored in dependency properties, so other
            ' activities can bind to them.
            Return CStr(MyBase.GetValue(Decrypt.DataProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(Decrypt.DataProperty, value)
        End Set
    End Property

#End Region

#Region "Password"

    ''' <summary>
    ''' Passwort 
    ''' </summary>
    Public Shared PasswordProperty As DependencyProperty = DependencyProperty.Register("Password", GetType(System.String), GetType(Decrypt))

    ''' <summary>
    ''' Passwort 
    ''' </summary>
    Public Property Password() As System.String
        Get
            Return CStr(MyBase.GetValue(Decrypt.PasswordProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(Decrypt.PasswordProperty, value)
        End Set
    End Property

#End Region

#Region "Salt"

    ''' <summary>
    ''' Salt
    ''' </summary>
    Public Shared SaltProperty As DependencyProperty = DependencyProperty.Register("Salt", GetType(System.String), GetType(Decrypt))

    ''' <summary>
    ''' Salt
    ''' </summary>
    Public Property Salt() As System.String
        Get
            Return CStr(MyBase.GetValue(Decrypt.SaltProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(Decrypt.SaltProperty, value)
        End Set
    End Property

#End Region

#Region "Result"

    ''' <summary>
    ''' Ergebnis der Entschlüsselung
    ''' </summary>
    Public Shared ResultProperty As DependencyProperty = DependencyProperty.Register("Result", GetType(System.String), GetType(Decrypt))

    ''' <summary>
    ''' Ergebnis der Entschlüsselung
    ''' </summary>
    Public Property Result() As System.String
        Get
            Return CStr(MyBase.GetValue(Decrypt.ResultProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(Decrypt.ResultProperty, value)
        End Set
    End Property

#End Region

#End Region

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        ' VB string comparison treats Nothing as String.Empty, so a missing input also skips
        ' decryption; Result then keeps its earlier value and is not cleared.
        If Data <> String.Empty AndAlso Password <> String.Empty AndAlso Salt <> String.Empty Then
            ' Password and Salt are passed unchanged, and any exception thrown by
            ' DecryptByPassword is not caught here.
            Result = TORTERIO.Crypto.AESCrypto.DecryptByPassword(Data, Password, Salt)
        End If

        ' Closed is returned whether or not decryption ran.
        Return ActivityExecutionStatus.Closed
    End Function

End Class
