Option Strict Off
Option Explicit On 

Module mRoutines

    Public gs_UnEncryptedString As Object
    Private ms_module As String = "mRoutines."

    ''' <summary>
    ''' The parameter is untyped, so under Option Strict Off the ToCharArray call on it is resolved
    ''' at run time.
    ''' </summary>
    Friend Function DecryptIt(ByVal vs_Encrypted) As String

        Dim x As Char
        Dim strNew As String
        Dim iKey As UShort

        Try

            DecryptIt = vbNullString

            For Each x In vs_Encrypted.ToCharArray

                iKey = Asc(x)
                'bitwise NOT
                iKey = Not iKey
                ' Not on a UShort gives 65535 minus the code, and subtracting 65280 leaves 255
                ' minus it: 'A' (65) becomes 65470, then 190.
                iKey = CType(iKey - 65280, UShort)
                strNew = strNew & Chr(iKey)

            Next

            ' For empty input the loop never runs and strNew stays Nothing, so Nothing is returned
            ' rather than an empty string.
            DecryptIt = strNew

        Catch ex As System.Exception

            ex.Source = ms_module & "DecryptIt"

            Throw ex

        Finally

        End Try

    End Function
    Friend Function EncryptIt(ByVal vs_Decrypted As String) As String

        Dim x As Char
        Dim strNew As String
        Dim iKey As UShort

        Try

            EncryptIt = vbNullString

            For Each x In vs_Decrypted.ToCharArray

                iKey = Asc(x)
                'bitwise NOT
                iKey = Not iKey
                ' Same complement as in DecryptIt; applying it twice restores the original code,
                ' so the two functions give identical results.
                iKey = CType(iKey - 65280, UShort)
                strNew = strNew & Chr(iKey)

            Next


            EncryptIt = strNew

        Catch ex As System.Exception

            ex.Source = ms_module & "EncryptIt"

            Throw ex

        Finally

        End Try

    End Function

End Module
