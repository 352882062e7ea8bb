Imports RA500NameSpace
Imports SerialIONamespace
Imports syroVel

''' <summary>
''' dotnet run --project example -- PORT: downloads every stored test from the RA500 on PORT and
''' prints its fields. dotnet run --project example -- encrypt TEXT: encrypts TEXT and decrypts it.
''' </summary>
Module Program
    Private WithEvents mo_Port As New SerialIO
    Private mo_Tests As New List(Of cAllStoredInformation)
    Private mo_Done As New Threading.ManualResetEvent(False)

    Sub Main(ByVal args() As String)
        If args(0) = "encrypt" Then
            Dim lo_Encryption As New cEncryption
            Dim ls_Encrypted As String = lo_Encryption.Encrypt(args(1))
            Console.WriteLine("Encrypted: " & String.Join(" ", ls_Encrypted.Select(Function(c) Asc(c))))
            Console.WriteLine("Decrypted: " & lo_Encryption.Decrypt(ls_Encrypted))
            Return
        End If

        mo_Port.PortName = args(0)
        mo_Port.NewLine = ControlChars.Cr
        mo_Port.OpenPort()
        mo_Port.WriteData(cRA500Commands.const_SEND_ALL_STORED_INFORMATION)
        mo_Done.WaitOne()
        For Each lo_Test In mo_Tests
            PrintTest(lo_Test)
        Next
        mo_Port.ClosePort()
    End Sub

    ' Each block starts with SOH, its number within its test and STX; a 1 starts a new test.
    Private Sub mo_Port_ReceiveData(ByVal ReadData As String) Handles mo_Port.ReceiveData
        If ReadData = cRA500Commands.const_ALL_DONE Then
            mo_Done.Set()
            Return
        End If
        Select Case Mid(ReadData, 2, 1)
            Case "1"
                mo_Tests.Add(New cAllStoredInformation With {.DataStream1 = ReadData})
            Case "2"
                mo_Tests.Last.DataStream2 = ReadData
            Case "3"
                mo_Tests.Last.DataStream3 = ReadData
        End Select
        mo_Port.WriteData(mo_Port.RepeatCommand)
    End Sub

    Private Sub PrintTest(ByVal vo_Test As cAllStoredInformation)
        Dim ls_Fields As New List(Of String) From {"PatientID", "TestType", "TestID", "SerialNumber", "TestDate", "TestTime", "TestDateTime", "CalibrationDate", "ExaminerID"}
        For Each ls_Side In {"Left", "Right"}
            For Each ls_Frequency In {"1KT", "500", "1k", "2k", "3k", "4k", "6k", "8k"}
                ls_Fields.Add(ls_Side & ls_Frequency)
                ls_Fields.Add(ls_Side & ls_Frequency & "TestMode")
            Next
        Next
        ls_Fields.Add("Extra")

        Console.WriteLine()
        For Each ls_Field In ls_Fields
            Try
                Console.WriteLine(ls_Field & ": " & CallByName(vo_Test, ls_Field, CallType.Get))
            Catch ex As InvalidCastException
                ' TestDateTime throws when the date does not parse under the current culture.
                Console.WriteLine(ls_Field & ": " & ex.Message)
            End Try
        Next
        For li_Index = 1 To 25
            Dim ls_Answer As String = vo_Test.GetAnswers(li_Index)
            If ls_Answer IsNot Nothing Then Console.WriteLine("Answer" & li_Index & ": " & ls_Answer)
        Next
    End Sub
End Module
