''' <summary>
''' Holds the command strings written to the RA500 and a class that rebuilds one stored record from
''' up to three received chunks. cAllStoredInformation keeps the raw chunks in DataStream1 to
''' DataStream3 and strips a fixed frame from each in ConcatinatedData. Every other property then
''' cuts a fixed-position slice from that joined string. Nothing is cached: each property read
''' rebuilds the joined string from the current chunks, so the chunks must be assigned before any
''' field is read. Dates pass through a culture check, and GetAnswers splits the comma-separated
''' tail after position 141 on demand.
''' </summary>
Public Class cRA500Commands
    Dim ms_module As String = ""
    'List of commands use by the RA500
    Public Const const_CONTINUE As String = Chr(6) & ControlChars.Cr
    ''' <summary>
    ''' The four send requests share one shape: the same leading control character, a digit from 1
    ''' to 4 choosing which records are sent, and a trailing carriage return.
    ''' </summary>
    Public Const const_SEND_ALL_STORED_INFORMATION As String = Chr(5) & "1" & ControlChars.Cr
    Public Const const_SEND_ONLY_BASELINE_INFORMATION As String = Chr(5) & "2" & ControlChars.Cr
    Public Const const_SEND_ONLY_NON_BASELINE_INFORMATION As String = Chr(5) & "3" & ControlChars.Cr
    Public Const const_SEND_ONLY_THE_CURRENT_TEST_INFORMATION As String = Chr(5) & "4" & ControlChars.Cr
    ''' <summary>
    ''' Unlike the request constants, this four-character value ends in a digit rather than a
    ''' carriage return.
    ''' </summary>
    Public Const const_ALL_DONE As String = Chr(1) & "0" & Chr(2) & "3"
End Class
''' <summary>
''' Parsed view of a reply to the send-all-stored-information command. Fields are strings sliced
''' with 1-based Mid positions, and the positions in the per-property comments refer to
''' ConcatinatedData, not to the raw chunks.
''' </summary>
Public Class cAllStoredInformation
    'This class is used and assigned when a string is received due to the send all stored information command being issued.

    Dim ms_module As String = "RA500AllStoredInformation"
    ''' <summary>
    ''' Raw received chunks exactly as the caller assigns them, including the leading and trailing
    ''' frame characters that ConcatinatedData drops. DataStream1 is required; the other two are
    ''' optional.
    ''' </summary>
    Dim ms_DataStream1 As String
    Dim ms_DataStream2 As String
    Dim ms_DataStream3 As String
    ''' <summary>
    ''' Each chunk loses its first 3 characters and a fixed number of trailing ones. Chunk 1 loses 5
    ''' when it is exactly 149 long (Mid from 4 for 149-8 = 141 characters, positions 4 to 144) and
    ''' 3 otherwise; chunk 2 loses 3 and chunk 3 loses 5. A 149-character first chunk therefore
    ''' yields exactly 141 characters, which ends with Extra and leaves no answer text. Mid rejects
    ''' a negative length, so chunk 1 and chunk 2 need at least 6 characters and chunk 3 at least 8
    ''' when set.
    ''' </summary>
    ReadOnly Property ConcatinatedData() As String
        Get
            If Len(ms_DataStream1) = 149 Then
                ConcatinatedData = Mid(ms_DataStream1, 4, Len(ms_DataStream1) - 8)
            Else
                ConcatinatedData = Mid(ms_DataStream1, 4, Len(ms_DataStream1) - 6)
            End If

            ' In VB string comparison Nothing and the empty string are equal, so an unset or empty
            ' chunk 2 or 3 is simply skipped.
            If ms_DataStream2 = vbNullString Then
            Else
                ConcatinatedData = ConcatinatedData & Mid(ms_DataStream2, 4, Len(ms_DataStream2) - 6)
            End If

            If ms_DataStream3 = vbNullString Then
            Else
                ConcatinatedData = ConcatinatedData & Mid(ms_DataStream3, 4, Len(ms_DataStream3) - 8)
            End If

        End Get
    End Property
    Property DataStream1() As String
        Get
            ' Because Nothing and "" compare equal, an empty string stored here reads back as
            ' Nothing; any other value is returned unchanged.
            If ms_DataStream1 = vbNullString Then
                DataStream1 = vbNullString
            Else
                DataStream1 = ms_DataStream1
            End If
        End Get
        Set(ByVal value As String)
            ms_DataStream1 = value
        End Set
    End Property
    Property DataStream2() As String
        Get
            If ms_DataStream2 = vbNullString Then
                DataStream2 = vbNullString
            Else
                DataStream2 = ms_DataStream2
            End If
        End Get
        Set(ByVal value As String)
            ms_DataStream2 = value
        End Set
    End Property
    Property DataStream3() As String
        Get
            If ms_DataStream3 = vbNullString Then
                DataStream3 = vbNullString
            Else
                DataStream3 = ms_DataStream3
            End If
        End Get
        Set(ByVal value As String)
            ms_DataStream3 = value
        End Set
    End Property
    ReadOnly Property PatientID() As String
        '1-15
        Get
            ' Like every field below, this rebuilds ConcatinatedData on each read. If the joined
            ' string is shorter than the slice, Mid returns only what exists or an empty string.
            PatientID = Mid(ConcatinatedData, 1, 15)
        End Get
    End Property
    ReadOnly Property TestType() As String
        '16-16
        Get
            TestType = Mid(ConcatinatedData, 16, 1)
        End Get
    End Property
    ReadOnly Property TestID() As String
        '17 - 28
        Get
            TestID = Mid(ConcatinatedData, 17, 12)
        End Get
    End Property
    ReadOnly Property SerialNumber() As String
        '29 -32
        Get
            SerialNumber = Mid(ConcatinatedData, 29, 4)
        End Get
    End Property
    ReadOnly Property TestDate() As String
        '33 -40
        Get
            ' The raw 8 characters at positions 33 to 40 are reordered only under the en-CA
            ' culture; see ReturnDateBasedOnCulture.
            TestDate = ReturnDateBasedOnCulture(Mid(ConcatinatedData, 33, 8))
        End Get
    End Property
    ReadOnly Property TestTime() As String
        '41 - 48
        Get
            TestTime = Mid(ConcatinatedData, 41, 8)
        End Get
    End Property
    ReadOnly Property TestDateTime() As String
        '33 - 48
        Get
            Dim ldt_tempDate As Date
            Dim ldt_tempTime As Date
            ' CDate parses both strings with the current culture and raises InvalidCastException
            ' when either is not a recognisable date or time. This parse therefore relies on
            ' TestDate having been reordered for that culture.
            ldt_tempDate = CDate(TestDate)
            ldt_tempTime = CDate(TestTime)

            ' The result is two-digit year, month and day, then 24-hour hours and minutes, with no
            ' separator between date and time: 11 characters in all. A time of 14:05 supplies the
            ' last five characters, "14:05".
            TestDateTime = Format(ldt_tempDate, "yyMMdd") & Format(ldt_tempTime, "HH:mm")
        End Get
    End Property
    ReadOnly Property CalibrationDate() As String
        '49 - 56
        Get
            CalibrationDate = ReturnDateBasedOnCulture(Mid(ConcatinatedData, 49, 8))
        End Get
    End Property
    ReadOnly Property ExaminerID() As String
        '57 - 71
        Get
            ExaminerID = Mid(ConcatinatedData, 57, 15)
        End Get
    End Property
#Region "Left singal"
    'Updated in 2.0.5.2
    ReadOnly Property HTLLeft() As String
        Get
            ' Positions 72 to 103 of the joined string hold eight 4-character groups. Each group
            ' is a 3-character value followed by a 1-character test mode, in the order 1KT, 500,
            ' 1k, 2k, 3k, 4k, 6k, 8k.
            HTLLeft = Mid(ConcatinatedData, 72, 32)
        End Get
    End Property
    ReadOnly Property Left1KT() As String
        Get
            ' Group n starts at 4n-3 within HTLLeft. So 1KT reads characters 1 to 3 with its mode
            ' at 4, and 8k reads 29 to 31 with its mode at 32.
            Left1KT = Mid(HTLLeft, 1, 3)
        End Get
    End Property
    ReadOnly Property Left1KTTestMode() As String
        Get
            Left1KTTestMode = Mid(HTLLeft, 4, 1)
        End Get
    End Property
    ReadOnly Property Left500() As String
        Get
            Left500 = Mid(HTLLeft, 5, 3)
        End Get
    End Property
    ReadOnly Property Left500TestMode() As String
        Get
            Left500TestMode = Mid(HTLLeft, 8, 1)
        End Get
    End Property
    ReadOnly Property Left1k() As String
        Get
            Left1k = Mid(HTLLeft, 9, 3)
        End Get
    End Property
    ReadOnly Property Left1kTestMode() As String
        Get
            Left1kTestMode = Mid(HTLLeft, 12, 1)
        End Get
    End Property
    ReadOnly Property Left2k() As String
        Get
            Left2k = Mid(HTLLeft, 13, 3)
        End Get
    End Property
    ReadOnly Property Left2kTestMode() As String
        Get
            Left2kTestMode = Mid(HTLLeft, 16, 1)
        End Get
    End Property
    ReadOnly Property Left3k() As String
        Get
            Left3k = Mid(HTLLeft, 17, 3)
        End Get
    End Property
    ReadOnly Property Left3kTestMode() As String
        Get
            Left3kTestMode = Mid(HTLLeft, 20, 1)
        End Get
    End Property
    ReadOnly Property Left4k() As String
        Get
            Left4k = Mid(HTLLeft, 21, 3)
        End Get
    End Property
    ReadOnly Property Left4kTestMode() As String
        Get
            Left4kTestMode = Mid(HTLLeft, 24, 1)
        End Get
    End Property
    ReadOnly Property Left6k() As String
        Get
            Left6k = Mid(HTLLeft, 25, 3)
        End Get
    End Property
    ReadOnly Property Left6kTestMode() As String
        Get
            Left6kTestMode = Mid(HTLLeft, 28, 1)
        End Get
    End Property
    ReadOnly Property Left8k() As String
        Get
            Left8k = Mid(HTLLeft, 29, 3)
        End Get
    End Property
    ReadOnly Property Left8kTestMode() As String
        Get
            Left8kTestMode = Mid(HTLLeft, 32, 1)
        End Get
    End Property
#End Region
#Region "Right Signal"
    'Updated in 2.05.2
    ReadOnly Property HTLRight() As String
        '104-135
        Get
            ' Same 32-character layout as HTLLeft, taken from positions 104 to 135, so each Right
            ' property uses the same offsets as its Left counterpart.
            HTLRight = Mid(ConcatinatedData, 104, 32)
        End Get
    End Property
    ReadOnly Property Right1KT() As String
        Get
            Right1KT = Mid(HTLRight, 1, 3)
        End Get
    End Property
    ReadOnly Property Right1KTTestMode() As String
        Get
            Right1KTTestMode = Mid(HTLRight, 4, 1)
        End Get
    End Property
    ReadOnly Property Right500() As String
        Get
            Right500 = Mid(HTLRight, 5, 3)
        End Get
    End Property
    ReadOnly Property Right500TestMode() As String
        Get
            Right500TestMode = Mid(HTLRight, 8, 1)
        End Get
    End Property
    ReadOnly Property Right1k() As String
        Get
            Right1k = Mid(HTLRight, 9, 3)
        End Get
    End Property
    ReadOnly Property Right1kTestMode() As String
        Get
            Right1kTestMode = Mid(HTLRight, 12, 1)
        End Get
    End Property
    ReadOnly Property Right2k() As String
        Get
            Right2k = Mid(HTLRight, 13, 3)
        End Get
    End Property
    ReadOnly Property Right2kTestMode() As String
        Get
            Right2kTestMode = Mid(HTLRight, 16, 1)
        End Get
    End Property
    ReadOnly Property Right3k() As String
        Get
            Right3k = Mid(HTLRight, 17, 3)
        End Get
    End Property
    ReadOnly Property Right3kTestMode() As String
        Get
            Right3kTestMode = Mid(HTLRight, 20, 1)
        End Get
    End Property
    ReadOnly Property Right4k() As String
        Get
            Right4k = Mid(HTLRight, 21, 3)
        End Get
    End Property
    ReadOnly Property Right4kTestMode() As String
        Get
            Right4kTestMode = Mid(HTLRight, 24, 1)
        End Get
    End Property
    ReadOnly Property Right6k() As String
        Get
            Right6k = Mid(HTLRight, 25, 3)
        End Get
    End Property
    ReadOnly Property Right6kTestMode() As String
        Get
            Right6kTestMode = Mid(HTLRight, 28, 1)
        End Get
    End Property
    ReadOnly Property Right8k() As String
        Get
            Right8k = Mid(HTLRight, 29, 3)
        End Get
    End Property
    ReadOnly Property Right8kTestMode() As String
        Get
            Right8kTestMode = Mid(HTLRight, 32, 1)
        End Get
    End Property
#End Region
    ReadOnly Property Extra() As String
        Get
            ' Positions 136 to 141 are the last fixed field; everything after them is the
            ' comma-separated answer list read by GetAnswers.
            Extra = Mid(ConcatinatedData, 136, 6)
        End Get
    End Property
    ReadOnly Property Answer1() As String
        Get
            ' Answer1 to Answer25 each pass their own number to GetAnswers, which rebuilds and
            ' re-splits the answer text on every read.
            Answer1 = GetAnswers(1)
        End Get
    End Property
    ReadOnly Property Answer2() As String
        Get
            Answer2 = GetAnswers(2)
        End Get
    End Property
    ReadOnly Property Answer3() As String
        Get
            Answer3 = GetAnswers(3)
        End Get
    End Property
    ReadOnly Property Answer4() As String
        Get
            Answer4 = GetAnswers(4)
        End Get
    End Property
    ReadOnly Property Answer5() As String
        Get
            Answer5 = GetAnswers(5)
        End Get
    End Property
    ReadOnly Property Answer6() As String
        Get
            Answer6 = GetAnswers(6)
        End Get
    End Property
    ReadOnly Property Answer7() As String
        Get
            Answer7 = GetAnswers(7)
        End Get
    End Property
    ReadOnly Property Answer8() As String
        Get
            Answer8 = GetAnswers(8)
        End Get
    End Property
    ReadOnly Property Answer9() As String
        Get
            Answer9 = GetAnswers(9)
        End Get
    End Property
    ReadOnly Property Answer10() As String
        Get
            Answer10 = GetAnswers(10)
        End Get
    End Property
    ReadOnly Property Answer11() As String
        Get
            Answer11 = GetAnswers(11)
        End Get
    End Property
    ReadOnly Property Answer12() As String
        Get
            Answer12 = GetAnswers(12)
        End Get
    End Property
    ReadOnly Property Answer13() As String
        Get
            Answer13 = GetAnswers(13)
        End Get
    End Property
    ReadOnly Property Answer14() As String
        Get
            Answer14 = GetAnswers(14)
        End Get
    End Property
    ReadOnly Property Answer15() As String
        Get
            Answer15 = GetAnswers(15)
        End Get
    End Property
    ReadOnly Property Answer16() As String
        Get
            Answer16 = GetAnswers(16)
        End Get
    End Property
    ReadOnly Property Answer17() As String
        Get
            Answer17 = GetAnswers(17)
        End Get
    End Property
    ReadOnly Property Answer18() As String
        Get
            Answer18 = GetAnswers(18)
        End Get
    End Property
    ReadOnly Property Answer19() As String
        Get
            Answer19 = GetAnswers(19)
        End Get
    End Property
    ReadOnly Property Answer20() As String
        Get
            Answer20 = GetAnswers(20)
        End Get
    End Property
    ReadOnly Property Answer21() As String
        Get
            Answer21 = GetAnswers(21)
        End Get
    End Property
    ReadOnly Property Answer22() As String
        Get
            Answer22 = GetAnswers(22)
        End Get
    End Property
    ReadOnly Property Answer23() As String
        Get
            Answer23 = GetAnswers(23)
        End Get
    End Property
    ReadOnly Property Answer24() As String
        Get
            Answer24 = GetAnswers(24)
        End Get
    End Property
    ReadOnly Property Answer25() As String
        Get
            Answer25 = GetAnswers(25)
        End Get
    End Property
    'Updated in 2.0.5.2
    Function GetAnswers(ByVal vi_Index As Integer) As String
        Try


            Dim ls_tempString As String
            Dim larr_results() As String

            ' Mid with no length returns everything from position 142 to the end. It returns an
            ' empty string when the joined data is 141 characters or shorter, and splitting an
            ' empty string gives a single empty element.
            ls_tempString = Mid(ConcatinatedData, 142)


            larr_results = ls_tempString.Split(","c)

            ' The index is accepted only when the split has more than vi_Index elements, that is,
            ' an upper bound of at least vi_Index. Example: "12, 7,3" splits into three pieces
            ' with upper bound 2, so index 2 returns "7" after Trim while index 3 returns Nothing.
            If larr_results.GetUpperBound(0) < vi_Index Then
                GetAnswers = vbNullString
                Exit Function
            End If

            ' Answers are 1-based. An index of 0 or less passes the check above and makes this
            ' lookup raise IndexOutOfRangeException, which the handler rethrows.
            GetAnswers = Trim(larr_results(vi_Index - 1))

        Catch ex As Exception
            ' Source is overwritten with the method name before the same exception is rethrown.
            ' Unlike ReturnDateBasedOnCulture, it carries no ms_module prefix.
            ex.Source = "GetAnswers"
            Throw ex

        Finally

        End Try
    End Function
    ''' <summary>
    ''' Reorders an 8-character date only when the current thread culture's IETF tag is exactly
    ''' en-CA. The result is characters 4-5, then 1-2, then 7-8, joined by slashes, so "ab/cd/ef"
    ''' becomes "cd/ab/ef". Any other culture gets the input unchanged, and characters 3 and 6 are
    ''' never read in the en-CA case.
    ''' </summary>
    Private Function ReturnDateBasedOnCulture(ByVal vs_Date As Object) As String
        ' This is updated to reflect the RA500 not sending date and time based on the Ietf Language Tag
        Try
            Dim ls_IetfLanguageTag As String

            ls_IetfLanguageTag = System.Threading.Thread.CurrentThread.CurrentCulture.IetfLanguageTag

            Select Case ls_IetfLanguageTag
                Case "en-CA"
                    ReturnDateBasedOnCulture = Mid(CStr(vs_Date), 4, 2) & "/" & Mid(CStr(vs_Date), 1, 2) & "/" & Mid(CStr(vs_Date), 7, 2)
                Case Else
                    ReturnDateBasedOnCulture = CStr(vs_Date)
            End Select

        Catch ex As Exception
            ' Source becomes ms_module joined directly to the method label with no separator, for
            ' example "RA500AllStoredInformationReturnDateBasedOnCulter".
            ex.Source = ms_module & "ReturnDateBasedOnCulter"
            Throw ex
        Finally

        End Try
    End Function
End Class
