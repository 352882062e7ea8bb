Imports System.Globalization
Imports RA500NameSpace
Imports Xunit

Public Class cAllStoredInformationTests
    ' The 141 fixed characters: patient, type, test, serial, test date and time, calibration
    ' date, examiner, the eight left and eight right threshold-mode groups, Extra.
    Private Const Fixed As String = "PAT000000000042" & "B" & "TEST00000007" & "5001" & "03/15/24" & "14:05:00" &
        "01/02/23" & "EXAMINER0000009" & "005A010B015C020D025E030F035G040H" & "045I050J055K060L065M070N075O080P" & "EXTRA1"

    ''' <summary>
    ''' With Fixed as the body and Chr(3) &amp; "ABCD" as the trailer, a block is 1 + 1 + 1 + 141 +
    ''' 5 = 149 characters.
    ''' </summary>
    Private Shared Function Block(ByVal vs_Number As String, ByVal vs_Body As String, ByVal vs_Trailer As String) As String
        Return Chr(1) & vs_Number & Chr(2) & vs_Body & vs_Trailer
    End Function

    ''' <summary>
    ''' The Finally restores the previous culture even when vf_Read throws, as in the last test, so
    ''' the swap cannot leak into other tests on the same thread.
    ''' </summary>
    Private Shared Function InCulture(Of T)(ByVal vs_Culture As String, ByVal vf_Read As Func(Of T)) As T
        Dim lo_Before As CultureInfo = CultureInfo.CurrentCulture
        CultureInfo.CurrentCulture = New CultureInfo(vs_Culture)
        Try
            Return vf_Read()
        Finally
            CultureInfo.CurrentCulture = lo_Before
        End Try
    End Function

    <Fact>
    Public Sub DecodesThreeBlocksWith149CharacterFirstBlock()
        ' The answer text is split across blocks 2 and 3 ("Ma" and "ybe"), and the two blocks end
        ' in trailers of different lengths (3 and 5 characters).
        Dim lo_Info As New cAllStoredInformation With {
            .DataStream1 = Block("1", Fixed, Chr(3) & "ABCD"),
            .DataStream2 = Block("2", "Y,N,Ma", Chr(3) & "AB"),
            .DataStream3 = Block("3", "ybe,Z", Chr(3) & "ABCD")}

        Assert.Equal(149, lo_Info.DataStream1.Length)
        Assert.Equal({"PAT000000000042", "B", "TEST00000007", "5001", "14:05:00", "EXAMINER0000009", "EXTRA1"},
                     {lo_Info.PatientID, lo_Info.TestType, lo_Info.TestID, lo_Info.SerialNumber, lo_Info.TestTime, lo_Info.ExaminerID, lo_Info.Extra})
        Assert.Equal({"005", "A", "010", "B", "015", "C", "020", "D", "025", "E", "030", "F", "035", "G", "040", "H"},
                     {lo_Info.Left1KT, lo_Info.Left1KTTestMode, lo_Info.Left500, lo_Info.Left500TestMode, lo_Info.Left1k, lo_Info.Left1kTestMode,
                      lo_Info.Left2k, lo_Info.Left2kTestMode, lo_Info.Left3k, lo_Info.Left3kTestMode, lo_Info.Left4k, lo_Info.Left4kTestMode,
                      lo_Info.Left6k, lo_Info.Left6kTestMode, lo_Info.Left8k, lo_Info.Left8kTestMode})
        Assert.Equal({"045", "I", "050", "J", "055", "K", "060", "L", "065", "M", "070", "N", "075", "O", "080", "P"},
                     {lo_Info.Right1KT, lo_Info.Right1KTTestMode, lo_Info.Right500, lo_Info.Right500TestMode, lo_Info.Right1k, lo_Info.Right1kTestMode,
                      lo_Info.Right2k, lo_Info.Right2kTestMode, lo_Info.Right3k, lo_Info.Right3kTestMode, lo_Info.Right4k, lo_Info.Right4kTestMode,
                      lo_Info.Right6k, lo_Info.Right6kTestMode, lo_Info.Right8k, lo_Info.Right8kTestMode})
        ' The answers run on from block 2 into block 3; the last piece, "Z", is never returned.
        Assert.Equal({"Y", "N", "Maybe", Nothing}, {lo_Info.Answer1, lo_Info.Answer2, lo_Info.Answer3, lo_Info.Answer4})
    End Sub

    <Fact>
    Public Sub FirstBlockOfAnotherLengthLosesThreeTrailingCharacters()
        ' Here the first block is 151 characters; the expected answers Y, N and then Nothing match
        ' the text after Extra once its three-character trailer Chr(3) & "AB" is gone.
        Dim lo_Info As New cAllStoredInformation With {.DataStream1 = Block("1", Fixed & "Y,N,", Chr(3) & "AB")}

        Assert.Equal({"PAT000000000042", "EXTRA1"}, {lo_Info.PatientID, lo_Info.Extra})
        Assert.Equal({"Y", "N", Nothing}, {lo_Info.GetAnswers(1), lo_Info.GetAnswers(2), lo_Info.GetAnswers(3)})
    End Sub

    <Fact>
    Public Sub DatesSwapUnderEnCaOnly()
        Dim lo_Info As New cAllStoredInformation With {.DataStream1 = Block("1", Fixed, Chr(3) & "ABCD")}

        ' Under en-CA the two-digit month and day trade places ("03/15/24" becomes "15/03/24");
        ' under fr-CA they come back unchanged.
        Assert.Equal({"15/03/24", "02/01/23"}, InCulture("en-CA", Function() {lo_Info.TestDate, lo_Info.CalibrationDate}))
        Assert.Equal({"03/15/24", "01/02/23"}, InCulture("fr-CA", Function() {lo_Info.TestDate, lo_Info.CalibrationDate}))
        ' The date 03/15/24 and the time 14:05:00 give "24" "03" "15" followed by "14:05"; the
        ' seconds are dropped.
        Assert.Equal("24031514:05", InCulture("en-US", Function() lo_Info.TestDateTime))
    End Sub

    <Fact>
    Public Sub TestDateTimeThrowsWhenTheDateDoesNotParse()
        ' "99/99/99" cannot be read as a date, so TestDateTime throws rather than returning text.
        Dim lo_Info As New cAllStoredInformation With {.DataStream1 = Block("1", Fixed.Replace("03/15/24", "99/99/99"), Chr(3) & "ABCD")}

        ' Assert.Throws requires exactly InvalidCastException, not a derived type, which is the
        ' type Program catches when printing.
        Assert.Throws(Of InvalidCastException)(Function() InCulture("en-US", Function() lo_Info.TestDateTime))
    End Sub
End Class
