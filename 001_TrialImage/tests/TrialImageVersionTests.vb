Imports Microsoft.Win32
Imports TrialImage
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TrialImageVersionTests
    Private ReadOnly trial As New TrialImageVersion()

    Private Const Over As String = "Sorry,Your trial period is over!!Please purchase this software."

    ' Every test starts with no record, or one that it writes the way WriteValue writes it.
    Public Sub New()
        ' Passing False lets the delete pass quietly when the key is absent, so the first test
        ' also starts clean. Every test shares this one key, which is why the assembly turns off
        ' parallel test runs.
        Registry.LocalMachine.DeleteSubKeyTree("Software\SecurityApp", False)
    End Sub

    Private Function Key() As RegistryKey
        ' CreateSubKey opens the key if it exists and creates it if not, with write access, so the
        ' helpers can run in any order.
        Return Registry.LocalMachine.CreateSubKey("Software\SecurityApp")
    End Function

    Private Function Day(ByVal offset As Integer) As String
        Return Format(Today.AddDays(offset), "dd/MM/yyyy")
    End Function

    Private Sub WriteRecord(ByVal firstDay As Date, ByVal lastDay As Date, ByVal used As String)
        ' Each date is scrambled on its own and joined by a plain semicolon.
        Key().SetValue("System_In", trial.SimpleCrypt(Format(firstDay, "dd/MM/yyyy")) & ";" & trial.SimpleCrypt(Format(lastDay, "dd/MM/yyyy")))
        If used IsNot Nothing Then Key().SetValue("System_Used", trial.SimpleCrypt(used))
    End Sub

    Private Function Read(ByVal name As String) As String
        Return trial.SimpleCrypt(Key().GetValue(name))
    End Function

    <Fact>
    Public Sub L1_FirstCallCreatesTheRecord()
        Assert.Null(trial.Regedit(10))
        ' Unscrambling the whole stored value gives back both dates but a scrambled separator, so
        ' this check expects SimpleCrypt to map each character on its own.
        Assert.Equal(Day(0) & trial.SimpleCrypt(";") & Day(10), Read("System_In"))
        Assert.Equal(Day(0), Read("System_Used"))
    End Sub

    <Fact>
    Public Sub L2_RunningTrialCountsDaysAcrossAMonthEnd()
        ' The last day of the month before sorts after today as text on most days.
        Dim firstDay As Date = Today.AddDays(-Today.Day)
        ' For example, on the 15th, firstDay is 15 days back, so period is 20 and the last day
        ' falls 5 days ahead.
        Dim period As Integer = Today.Day + 5
        WriteRecord(firstDay, firstDay.AddDays(period), Day(0))

        Assert.Equal("123You have 5 days remaining in your free trial period.", trial.Regedit(period))
    End Sub

    <Theory>
    <InlineData(-10, 5, 10)>
    <InlineData(-2, 0, 10)>
    <InlineData(-5, -1, 10)>
    <InlineData(1, 11, 10)>
    Public Sub L3_TrialOverWhenUsedUpLastDayReachedOrFirstDayAhead(ByVal firstOffset As Integer, ByVal lastOffset As Integer, ByVal period As Integer)
        ' The cases are: ten of ten days used, the last day being today, the last day already
        ' past, and a first day still to come.
        WriteRecord(Today.AddDays(firstOffset), Today.AddDays(lastOffset), Day(0))

        Assert.Equal(Over, trial.Regedit(period))
    End Sub

    <Fact>
    Public Sub L4_ChangedSystemInIsRefused()
        WriteRecord(Today, Today.AddDays(10), Day(0))
        ' A single date with no separator stands in for a tampered record; deleting the value
        ' gives the other refusal.
        Key().SetValue("System_In", trial.SimpleCrypt(Day(0)))
        Assert.Equal("You have modified some setting,you are un-authorized to use the application.", trial.Regedit(10))

        Key().DeleteValue("System_In")
        Assert.Equal("You have change settings,you are un-authorized to use the application.", trial.Regedit(10))
    End Sub

    <Fact>
    Public Sub L5_L8_RegisteredCopyAnswers456()
        ' The first call creates the record that registering then marks.
        trial.Regedit(10)

        Assert.True(trial.WriteRegisteredValue())
        Assert.Equal("456", trial.Regedit(10))
    End Sub

    <Theory>
    <InlineData(0, "LogIn")>
    <InlineData(1, "You have change your system Date manually,you are un-authorized to use the application.")>
    Public Sub L6_LogInUnlessTheDayOfUseIsAfterToday(ByVal usedOffset As Integer, ByVal expected As String)
        ' A day of use one day ahead means the clock was set back.
        WriteRecord(Today, Today.AddDays(10), Day(usedOffset))

        Assert.Equal(expected, trial.GetLastAccessDateTime())
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("1/1/2026")>
    Public Sub L6_MissingOrMalformedDayOfUseIsRefused(ByVal used As String)
        ' Nothing leaves System_Used unwritten, and the unpadded text does not match the
        ' dd/MM/yyyy form.
        WriteRecord(Today, Today.AddDays(10), used)

        Assert.Equal("You have change some settings,you are un-authorized to use the application.", trial.GetLastAccessDateTime())
    End Sub

    <Fact>
    Public Sub L7_SaveRecordsTodayAsTheDayOfUse()
        ' Yesterday is stored first, so the check shows that the save overwrote it.
        WriteRecord(Today.AddDays(-3), Today.AddDays(7), Day(-1))

        trial.SaveLastAceessDateTime()

        Assert.Equal(Day(0), Read("System_Used"))
    End Sub

    <Fact>
    Public Sub L9_SimpleCryptIsItsOwnInverse()
        Dim hidden As String = trial.SimpleCrypt("16/12/2026;Version")

        Assert.NotEqual("16/12/2026;Version", hidden)
        Assert.Equal("16/12/2026;Version", trial.SimpleCrypt(hidden))
    End Sub
End Class
