Option Strict On
Option Explicit On 

Public Class cEncryption

    ''' <summary>
    ''' Joined with the method name into ex.Source, so a rethrown error names the wrapper it passed
    ''' through.
    ''' </summary>
    Private ms_module As String = "cEncryption."

    Private ms_Unencrypted As String

    ''' <summary>
    ''' A shared constructor runs before the class is first used, so the provider is registered
    ''' ahead of every Encrypt or Decrypt call.
    ''' </summary>
    Shared Sub New()
        ' Chr and Asc above 127 use the ANSI code page (1252), which .NET has only through this provider.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

    Public Function Encrypt(ByVal vs_String As String) As String

        Try
            Encrypt = EncryptIt(vs_String)

        Catch ex As System.Exception

            ex.Source = ms_module & "Encrypt"

            Throw ex

        Finally

        End Try

    End Function


    Public Function Decrypt(ByVal vs_Encrypted As String) As String

        Try

            ' DecryptIt applies the same byte complement as EncryptIt, so Decrypt(Encrypt(s))
            ' returns s.
            Decrypt = DecryptIt(vs_Encrypted)

        Catch ex As System.Exception

            ex.Source = ms_module & "Decrypt"

            Throw ex

        Finally

        End Try

    End Function

End Class
