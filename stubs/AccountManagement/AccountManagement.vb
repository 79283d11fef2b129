' Stand-in for System.DirectoryServices.AccountManagement (Windows domain sign-in), which Mono lacks.
' Compiled into 001_quadelio. ValidateCredentials checks "DOMAIN\user<TAB>password" lines of a local store:
' the file named by SELLADOR_WINDOWS_LOGINS, else windows-logins.txt beside this source file.
' Only the members 001_quadelio calls.
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Global.System.DirectoryServices.AccountManagement

    Friend Enum ContextType
        Domain = 1
    End Enum

    Friend Class PrincipalContext
        Implements IDisposable

        Private ReadOnly domain As String

        Public Sub New(contextType As ContextType, name As String)
            domain = name
        End Sub

        Public Function ValidateCredentials(userName As String, password As String) As Boolean
            Dim wanted As String = domain & "\" & userName
            For Each line As String In File.ReadAllLines(StorePath())
                Dim parts As String() = line.Split(ControlChars.Tab)
                If parts.Length = 2 AndAlso String.Equals(parts(0), wanted, StringComparison.OrdinalIgnoreCase) Then Return parts(1) = password
            Next
            Return False
        End Function

        Private Shared Function StorePath(<CallerFilePath> Optional source As String = "") As String
            Dim fromEnvironment As String = Environment.GetEnvironmentVariable("SELLADOR_WINDOWS_LOGINS")
            If Not String.IsNullOrEmpty(fromEnvironment) Then Return fromEnvironment
            Return Path.Combine(Path.GetDirectoryName(source), "windows-logins.txt")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
