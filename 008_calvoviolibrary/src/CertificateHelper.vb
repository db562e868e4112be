' Finds a PKCS#12 certificate file under an install directory and manages whether it is in the
' local machine certificate store. Instance members build the file path from the directory given
' to the constructor. Shared members work only by thumbprint. A caller can read the thumbprint
' with GetThumbprint, then check, add or remove the certificate by that value.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

Namespace calvovio.library
Public Class CertificateHelper

    Const FileName As String = "calvovio_server_win.p12"
    Const Password As String = "password"

    Private _installedPath As String
    Public ReadOnly Property sourceFileName() As String
        Get
            Return Path.Combine(_installedPath, FileName)
        End Get
    End Property

    ''' <summary>
    ''' The parameterless constructor is private, so every instance must be given the install
    ''' directory that sourceFileName depends on.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(installedPath As String)
        _installedPath = installedPath
    End Sub

    Public Function SourceFileExists() As Boolean
        Return File.Exists(sourceFileName)
    End Function

    Public Function GetThumbprint() As String
        ' The file is checked first so that a missing file raises FileNotFoundException carrying
        ' the full path.
        If Not SourceFileExists() Then Throw New FileNotFoundException("Certificate file not found", sourceFileName)
        Dim certificate = New X509Certificate2(sourceFileName, Password)
        Return certificate.Thumbprint
    End Function


    Public Shared Function FoundInStore(thumbprint As String) As Boolean
        If String.IsNullOrEmpty(thumbprint) Then Throw New ArgumentNullException(NameOf(thumbprint))
        Dim store As X509Store = New X509Store(StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadOnly)
        Dim found As Boolean = False
        ' With validOnly False, expired or untrusted certificates also match; the loop stops at
        ' the first match.
        For Each certificate In store.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, False)
            found = True
            Exit For
        Next
        store.Close()
        Return found
    End Function

    Public Sub AddToStore()
        Dim store As X509Store = New X509Store(StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadWrite)
        Try
            ' MachineKeySet with PersistKeySet keeps the private key in the machine key store
            ' rather than discarding it when this object is released.
            Dim certificate = New X509Certificate2(sourceFileName, Password, X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.PersistKeySet)
            store.Add(certificate)
        Finally
            store.Close()
        End Try
    End Sub

    Public Shared Function RemoveFromStore(thumbprintToFind As String) As Boolean
        Dim store As New X509Store(StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadWrite)
        Dim deleted = False
        ' Every matching certificate is removed, and the result is True if at least one was found.
        For Each certificate In store.Certificates.Find(X509FindType.FindByThumbprint, thumbprintToFind, False)
            deleted = True
            store.Remove(certificate)
        Next
        store.Close()
        Return deleted
    End Function
End Class
End Namespace
