Imports Microsoft.Win32

Namespace Core

    ''' <summary>Registry reads that give "" or an empty list instead of failing.</summary>
    Public Class RegistryHelper

        ''' <summary>Value Name of the key as text (Name "" = the default value); "" when missing.</summary>
        Public Shared Function GetValue(ByVal Root As RegistryKey, ByVal SubKey As String, ByVal Name As String) As String
            Try
                Using k As RegistryKey = Root.OpenSubKey(SubKey)
                    If k Is Nothing Then Return ""
                    Dim v As Object = k.GetValue(Name)
                    If v Is Nothing Then Return ""
                    If TypeOf v Is String() Then Return String.Join(vbCrLf, CType(v, String()))
                    Return v.ToString
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>Subkey names; an empty array when the key is missing. Machine names a remote computer.</summary>
        Public Shared Function EnumKeys(ByVal Root As RegistryKey, ByVal SubKey As String, Optional ByVal Machine As String = "") As String()
            Try
                Dim baseKey As RegistryKey = Root
                If Not String.IsNullOrEmpty(Machine) Then
                    Dim hive As RegistryHive = If(Root.Name = Registry.CurrentUser.Name, RegistryHive.CurrentUser, RegistryHive.LocalMachine)
                    baseKey = RegistryKey.OpenRemoteBaseKey(hive, Machine)
                End If
                Using k As RegistryKey = baseKey.OpenSubKey(SubKey)
                    If k Is Nothing Then Return New String() {}
                    Return k.GetSubKeyNames()
                End Using
            Catch ex As Exception
                Return New String() {}
            End Try
        End Function

        ''' <summary>Value names of the key; an empty array when the key is missing.</summary>
        Public Shared Function EnumValues(ByVal Root As RegistryKey, ByVal SubKey As String) As String()
            Try
                Using k As RegistryKey = Root.OpenSubKey(SubKey)
                    If k Is Nothing Then Return New String() {}
                    Return k.GetValueNames()
                End Using
            Catch ex As Exception
                Return New String() {}
            End Try
        End Function

    End Class

End Namespace
