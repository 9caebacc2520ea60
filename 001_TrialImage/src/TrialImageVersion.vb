Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Imports Microsoft.VisualBasic


Public Class TrialImageVersion
    ''' <summary>
    ''' Working state for GetValueFromReg: it fills the date parts from the stored registry value,
    ''' and DisplayApplicationStatus sets RemainsDays1 only when days are left, so the later checks
    ''' read whatever that call left there.
    ''' </summary>
    Dim Last, First, RemainsDays, RemainsDays1, strOldDay, strOldMonth, strOldYear As String
    Dim strFinalDay, strFinalMonth, strFinalYear As String, mintSystem_UsedTrialDays As Integer
    ''' <summary>
    ''' Filled as a side effect: StartDate, LastDate and FinalDate by WriteValue, and FinalDateTime
    ''' by SaveLastAceessDateTime.
    ''' </summary>
    Public StartDate As String
    Public LastDate As String
    Public FinalDate As String
    Public FinalDateTime As String


#Region "Begin"
    Public Function Regedit(ByVal TrialPeriod As Int32) As String
        Try
            Dim RegistryValue, rkTemp As RegistryKey
            Dim Category As String = ""
            rkTemp = Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
            rkTemp = Registry.LocalMachine.OpenSubKey("Software\SecurityApp", True)
            ' A missing key means a first run: the key is created and WriteValue stores the start
            ' and end dates. Exit Try then leaves the function without a Return, so a first run
            ' yields Nothing and not a message.
            If rkTemp Is Nothing Then
                rkTemp = Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
                rkTemp.CreateSubKey("SecurityApp")
                rkTemp.Close()
                If WriteValue(TrialPeriod) Then
                    Exit Try
                Else
                    Return "setting fail."
                End If
            Else
                ' Once the key exists, every result comes from GetValueFromReg.
                Category = GetValueFromReg(TrialPeriod)
                Return Category
            End If


        Catch ex As Exception
            Return ""

        End Try


    End Function

#Region "Get Value"
    Private Function GetValueFromReg(ByVal mintTrialPeriod As Integer) As String
        Dim StrSystem_UsedTrialDays, FinalTime, FinalString As String
        Dim strSystem_Used As String

        Dim rtnSystemIn, rtnVersion As String
        Dim rkTemp As RegistryKey
        Dim cate As String
        Dim Category As String = ""
        rkTemp = Registry.LocalMachine.OpenSubKey("Software\SecurityApp", True)

        ' Under VB string comparison a missing value (Nothing) equals "", so a deleted System_In
        ' is treated like an empty one.
        rtnSystemIn = rkTemp.GetValue("System_In")
        ' SimpleCrypt returns Nothing for a missing Version, because its loop never runs. So only
        ' a key without Version goes through the trial checks, and any stored Version gives "456".
        rtnVersion = SimpleCrypt(rkTemp.GetValue("Version"))

        If rtnSystemIn = "" Then
            Return "You have change settings,you are un-authorized to use the application."

        End If

        If IsNothing(rtnVersion) Then
            cate = SimpleCrypt(rtnSystemIn)
            ' The decoded value must be 21 characters: two dd/MM/yyyy dates of 10 each around a
            ' one-character separator at index 10. The date parts are then cut at fixed offsets 0,
            ' 3 and 6 for the start and 11, 14 and 17 for the end.
            If cate.Length = Trim("21") Then
                Last = cate.Substring(11)
                strOldDay = cate.Substring(0, 2)
                strOldMonth = cate.Substring(3, 2)
                strOldYear = cate.Substring(6, 4)
                strFinalDay = cate.Substring(11, 2)
                strFinalMonth = cate.Substring(14, 2)
                strFinalYear = cate.Substring(17, 4)
                First = cate.Substring(0, 10)
                ' DiffDate gives the absolute number of days between the start date and now. With
                ' a 30-day trial and 12 days used, DisplayApplicationStatus sets RemainsDays1 to
                ' 18.
                RemainsDays = DisplayApplicationStatus(DiffDate(strOldDay, strOldMonth, strOldYear), mintTrialPeriod)
                mintSystem_UsedTrialDays = DiffDate(strOldDay, strOldMonth, strOldYear)
                Dim strCurrentDate As String = Format(Today, "dd/MM/yyyy")
                Dim firstDate, lastDate As Date
                ' Each date is parsed exactly as dd/MM/yyyy in the current culture. If parsing
                ' fails, the code falls back to comparing the raw strings. firstAhead is true when
                ' the start date lies after today.
                Dim firstAhead As Boolean = If(Date.TryParseExact(First, "dd/MM/yyyy", Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, firstDate), firstDate > Today, First > strCurrentDate)
                Dim lastPast As Boolean = If(Date.TryParseExact(Last, "dd/MM/yyyy", Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, lastDate), lastDate < Today, Last < strCurrentDate)
                If RemainsDays1 = 0 Then
                    Return "Sorry,Your trial period is over!!Please purchase this software."
                End If
                ' This compares only the two-digit month texts of the end date and today. When the
                ' end month is later, the end-date-passed test is left out and only a start in the
                ' future or an exact end-day match ends the trial.
                If Last.Substring(3, 2) > strCurrentDate.Substring(3, 2) Then
                    If Last = strCurrentDate Or firstAhead Then
                        Return "Sorry,Your trial period is over!!Please purchase this software."
                    Else
                        strSystem_Used = GetLastAccessDateTime()
                        If strSystem_Used = "LogIn" Then
                            ' A missing remaining count is reported as the last day. Accepting
                            ' messages carry the "123" prefix, which sets them apart from the
                            ' rejection texts.
                            If RemainsDays1 = Nothing Then
                                Return "123" & "Today is your last day in your free trial period."
                            Else
                                Return "123" & "You have " & RemainsDays1 & " days remaining in your free trial period."
                            End If

                        Else
                            ' Returns the rejection text from GetLastAccessDateTime unchanged, for
                            ' example when the clock was turned back.
                            Return strSystem_Used
                        End If
                    End If
                Else


                    ' In this branch an end date that has already passed also ends the trial.
                    If Last = strCurrentDate Or lastPast Or firstAhead Then
                        Return "Sorry,Your trial period is over!!Please purchase this software."
                    Else


                        strSystem_Used = GetLastAccessDateTime()
                        If strSystem_Used = "LogIn" Then

                            If RemainsDays1 = Nothing Then
                                Return "123" & "Today is your last day in your free trial period."
                            Else
                                Return "123" & "You have " & RemainsDays1 & " days remaining in your free trial period."
                            End If
                        Else

                            Return strSystem_Used
                        End If
                    End If
                End If
            Else
                Return "You have modified some setting,you are un-authorized to use the application."
            End If
        Else
            Return "456"
        End If

    End Function
#End Region

    'Read Encrypted String
    Private Function funcEncrpt_Date(ByVal mDate As String) As String
        ' Walks each character of the trimmed input. A "1" (code 49) is shifted down by 5 to ",",
        ' and every other character is shifted down by 10, so "2" (50) becomes "(" (40).
        ' funcDecrpt_Date undoes these shifts.
        Dim x As Integer = 0
        Dim strEncrpt_Text As String = ""
        Try
            For x = 1 To Len(mDate)
                If Mid(Trim(mDate), x, 1) = "1" Then
                    strEncrpt_Text = strEncrpt_Text & ChrW((Asc(Mid(Trim(mDate), x, 1))) - 5)
                Else
                    strEncrpt_Text = strEncrpt_Text & ChrW((Asc(Mid(Trim(mDate), x, 1))) - 10)
                End If
            Next x

            ' When the shifted text contains an apostrophe, one more apostrophe is appended at its
            ' end.
            If (InStr(strEncrpt_Text, "'")) Then
                strEncrpt_Text = strEncrpt_Text & "'"
            End If

        Catch ex As Exception

        End Try

        ' Any exception is swallowed and the text built so far is returned.
        Return strEncrpt_Text

    End Function

    'Read Decrypted String
    Private Function funcDecrpt_Date(ByVal mDate As String) As String
        Dim x As Integer = 0
        Dim strDecrpt_Text As String = ""

        Try
            For x = 1 To Len(mDate)
                ' "," is shifted up by 5 back to "1", and everything else up by 10, mirroring
                ' funcEncrpt_Date.
                If Mid(Trim(mDate), x, 1) = "," Then
                    strDecrpt_Text = strDecrpt_Text & ChrW((Asc(Mid(Trim(mDate), x, 1))) + 5)
                Else
                    strDecrpt_Text = strDecrpt_Text & ChrW((Asc(Mid(Trim(mDate), x, 1))) + 10)
                End If
            Next x
        Catch ex As Exception

        End Try

        Return strDecrpt_Text

    End Function

    'Write System In to Registry
    Private Function WriteValue(ByVal TrialPeriod As Int32) As Boolean
        Try
            Dim RegistryValue As RegistryKey
            RegistryValue = Registry.LocalMachine.OpenSubKey("Software\SecurityApp", True)
            ' Stores today and today plus TrialPeriod days, each encoded separately and joined by
            ' ";". GetValueFromReg later decodes the whole string at once and reads both dates by
            ' position.
            StartDate = Format(Today, "dd/MM/yyyy")
            LastDate = Format(Today.AddDays(TrialPeriod), "dd/MM/yyyy")
            FinalDate = SimpleCrypt(StartDate) & ";" & SimpleCrypt(LastDate)
            RegistryValue.SetValue("System_In", FinalDate)
            Dim FinalSystem_Used As String = Format(Today, "dd/MM/yyyy")
            ' System_Used starts at the install date, so the clock-rollback check in
            ' GetLastAccessDateTime has a first reference point.
            RegistryValue.SetValue("System_Used", SimpleCrypt(FinalSystem_Used))
            RegistryValue.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

#Region "Get Last Access Time From Registry"
    'Read LastAccessDate & LastAccessTime From Regsitry
    Public Function GetLastAccessDateTime() As String
        Try
            Dim rtnSystem_User As String
            Dim rkey = Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
            rkey = Registry.LocalMachine.OpenSubKey("Software\SecurityApp", True)
            ' The decoded last-use date must be exactly 10 characters (dd/MM/yyyy). An empty or
            ' reshaped value is rejected before any comparison.
            rtnSystem_User = SimpleCrypt(rkey.GetValue("System_Used"))
            If rtnSystem_User = "" OrElse rtnSystem_User.ToString.Length <> Trim("10") Then
                Return "You have change some settings,you are un-authorized to use the application."
            Else
                Dim strCurrentDate As String = Format(Today, "dd/MM/yyyy")
                Dim lastUsedDate As Date
                Dim dateTurnedBack As Boolean
                If Date.TryParseExact(rtnSystem_User, "dd/MM/yyyy", Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, lastUsedDate) Then
                    ' The clock counts as turned back when today is earlier than the last recorded
                    ' use. If parsing fails, the date strings are compared as text instead.
                    dateTurnedBack = Today < lastUsedDate
                Else
                    dateTurnedBack = strCurrentDate < rtnSystem_User
                End If
                If dateTurnedBack Then
                    Return "You have change your system Date manually,you are un-authorized to use the application."
                Else
                    Return "LogIn"
                End If
            End If
        Catch ex As Exception
            ' Any exception, such as a missing key, returns "" and not "LogIn", so GetValueFromReg
            ' passes the empty string back to its caller.
            Return ""
        End Try
    End Function
#End Region
    'Save LastAccess Date & LastAccess Time to Regsitry
    Public Sub SaveLastAceessDateTime()
        Try
            Dim rkey = Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
            rkey = Registry.LocalMachine.OpenSubKey("Software\SecurityApp", True)
            ' Moves the rollback reference forward to today. The rollback check only compares
            ' against the most recent date saved here or by WriteValue.
            Dim strSystem_Used As String = Format(Today, "dd/MM/yyyy")
            FinalDateTime = SimpleCrypt(strSystem_Used)
            rkey.SetValue("System_Used", FinalDateTime)
            rkey.Close()
        Catch ex As Exception

        End Try


    End Sub

    Private Function DisplayApplicationStatus(ByVal pDaysSystem_Used As Integer, ByVal pTotalDays As Integer) As String
        ' A negative period is reported before any day arithmetic.
        If pTotalDays < 0 Then
            Return "An error has occurred! The author has alloted you a trial period less than zero days, which is impossible. Please contact the author and tell him/her of this error."
        End If

        ' No remaining days are stored when the trial is used up, so RemainsDays1 keeps whatever
        ' value it had before.
        If (pDaysSystem_Used >= pTotalDays) Then
            Return "Your trial has expired!"

        End If

        RemainsDays1 = pTotalDays - pDaysSystem_Used
        Return ("You have " & (pTotalDays - pDaysSystem_Used).ToString() & " days remaining in your free trial period.")

    End Function

    'Get Difference between two Dates
    Private Function DiffDate(ByVal OrigDay As String, ByVal OrigMonth As String, ByVal OrigYear As String) As Integer

        Try

            Dim SysDate, InitDate As DateTime
            ' Builds midnight of the stored start date. A non-numeric or out-of-range part throws
            ' and lands in the Catch.
            InitDate = New DateTime(Convert.ToInt32(OrigYear), Convert.ToInt32(OrigMonth), Convert.ToInt32(OrigDay), 0, 0, 0)
            SysDate = InitDate
            ' Math.Abs makes a start date in the future also count as elapsed days, so the result
            ' is never negative.
            Return Math.Abs(Convert.ToInt32(DateDiff(DateInterval.Day, SysDate, DateTime.Now)))
        Catch
            'If there is some date error the Function will return 0, so don't allow the user to test the program more
            Return 0
        End Try
    End Function

#End Region

    Public Function WriteRegisteredValue() As Boolean
        Try
            Dim RegistryValue As RegistryKey
            RegistryValue = Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
            RegistryValue = Registry.LocalMachine.OpenSubKey("Software\SecurityApp", True)
            ' Writes the encoded Version value. After that, GetValueFromReg returns "456" and
            ' skips every trial date check.
            RegistryValue.SetValue("Version", SimpleCrypt("RegisterdWithTormeNo"))
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Flips the high bit of each character: codes below 128 gain 128 and codes above 128 lose 128.
    ''' For example, "0" (48) becomes code 176 and back again, so the same function both encodes and
    ''' decodes registry values.
    ''' </summary>
    Function SimpleCrypt(ByVal Text As String) As String
        Dim ch As String = String.Empty, i As Int32
        For i = 1 To Len(Text)
            If Asc(Mid(Text, i, 1)) < 128 Then
                ch = Asc(Mid(Text, i, 1)) + 128
            ElseIf Asc(Mid(Text, i, 1)) > 128 Then
                ch = Asc(Mid(Text, i, 1)) - 128
            End If
            Mid(Text, i, 1) = Chr(CInt(ch))
        Next
        SimpleCrypt = Text
    End Function

End Class
