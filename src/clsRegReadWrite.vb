' Wraps one registry key chosen at construction by root, subkey path and mode, then reads or
' writes named values on it. Read mode opens an existing subkey read-only; Write mode creates it
' if needed and opens it writable. The write methods store values on that key. GetValue turns
' every outcome into a string, with "false" standing for no usable value.
Imports Microsoft.Win32

Public Class clsRegReadWrite
    Public Enum RegistryRoot
        CurrentUser = 1
        LocalMachine = 2
        ClassesRoot = 3
        Users = 4
        CurrentConfig = 5
    End Enum
    Public Enum regReadWrite
        Read = 1
        Write = 2
    End Enum

    ''' <summary>
    ''' cobjKey is the one key every method uses; it stays Nothing if the root matches no case or a
    ''' read-mode subkey does not exist.
    ''' </summary>
    Private cobjKey As RegistryKey, cobjRegSubKey As RegistryKey

    ''' <summary>
    ''' Leaves cobjKey Nothing, so GetValue always returns "false".
    ''' </summary>
    Public Sub New()

    End Sub


    Public Sub New(pchrReadWrite As regReadWrite, pstrRoot As RegistryRoot, pstrSubKey As String)

        ' Any mode other than Read falls to the create branch below.
        If pchrReadWrite = regReadWrite.Read Then
            Select Case pstrRoot
                Case RegistryRoot.CurrentUser
                    cobjKey = Registry.CurrentUser.OpenSubKey(pstrSubKey)

                Case RegistryRoot.LocalMachine
                    cobjKey = Registry.LocalMachine.OpenSubKey(pstrSubKey)

                Case RegistryRoot.ClassesRoot
                    cobjKey = Registry.ClassesRoot.OpenSubKey(pstrSubKey)

                Case RegistryRoot.Users
                    cobjKey = Registry.Users.OpenSubKey(pstrSubKey)

                Case RegistryRoot.CurrentConfig
                    cobjKey = Registry.CurrentConfig.OpenSubKey(pstrSubKey)

            End Select
        Else
            Select Case pstrRoot
                Case RegistryRoot.CurrentUser
                    cobjKey = Registry.CurrentUser.CreateSubKey(pstrSubKey)

                Case RegistryRoot.LocalMachine
                    cobjKey = Registry.LocalMachine.CreateSubKey(pstrSubKey)

                Case RegistryRoot.ClassesRoot
                    cobjKey = Registry.ClassesRoot.CreateSubKey(pstrSubKey)

                Case RegistryRoot.Users
                    cobjKey = Registry.Users.CreateSubKey(pstrSubKey)

                Case RegistryRoot.CurrentConfig
                    cobjKey = Registry.CurrentConfig.CreateSubKey(pstrSubKey)

            End Select
        End If


    End Sub

    Public Sub WriteRegkey(pstrKeyName As String, pstrValue As String)
        cobjKey.SetValue(pstrKeyName, pstrValue)
    End Sub
    Public Sub WriteRegkeyBinary(pstrKeyName As String, pobjValue As Object)
        ' With Binary kind, SetValue expects a byte array and rejects other types.
        cobjKey.SetValue(pstrKeyName, pobjValue, RegistryValueKind.Binary)
    End Sub

    Public Function GetValue(pstrValue As String) As String

        Dim lstrValue As String

        ' "false" is the default, kept whenever no later assignment runs.
        GetValue = "false"

        Try
            If cobjKey IsNot Nothing Then
                ' Convert.ToString turns a missing value (Nothing) into an empty string. So a
                ' missing value and a stored "" both yield "false".
                lstrValue = Convert.ToString(cobjKey.GetValue(pstrValue))

                If Len(lstrValue) > 0 Then
                    GetValue = lstrValue
                Else
                    GetValue = "false"
                End If
            End If
        Catch ex As System.Security.SecurityException
        Catch ex As System.IO.IOException
        Catch ex As ArgumentException
        Catch ex As Exception
        End Try

    End Function

End Class
