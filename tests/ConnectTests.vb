' The add-in's jobs, driven through Connect as Office joins it, with the stand-in hosts of stubs/.
' The tests share this process's marker file, PATH and Console, so they stay in this one class, which
' xunit runs one test at a time. None reaches a MsgBox.
Public Class ConnectTests
    Implements IDisposable

    Private ReadOnly mOut As New IO.StringWriter
    ''' <summary>
    ''' The real Console writer, saved before the constructor swaps in mOut, so Dispose can put it
    ''' back.
    ''' </summary>
    Private ReadOnly mConsole As IO.TextWriter = Console.Out
    Private ReadOnly mPath As String = Environment.GetEnvironmentVariable("PATH")
    ''' <summary>
    ''' A per-process file in the temp folder; a button click is expected to write the add-in's name
    ''' into it. The constructor deletes it so each test starts without one, and Dispose deletes it
    ''' again.
    ''' </summary>
    Private ReadOnly mMarker As String = IO.Path.GetTempPath() & "WLOffice" & Process.GetCurrentProcess().Id & ".txt"
    Private ReadOnly mVersion As String = GetType(NOfficeAddin2003.Connect).Assembly.GetName().Version.ToString()
    ''' <summary>
    ''' One empty array is passed ByRef to every lifecycle call of a test.
    ''' </summary>
    Private mCustom As Array = New Object() {}

    ''' <summary>
    ''' xunit makes a new instance for each test, so each test gets a fresh writer and starts
    ''' without a marker.
    ''' </summary>
    Public Sub New()
        IO.File.Delete(mMarker)
        Console.SetOut(mOut)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(mConsole)
        Environment.SetEnvironmentVariable("PATH", mPath)
        IO.File.Delete(mMarker)
    End Sub

    ' A stand-in host with the given number of windows, documents or workbooks open.
    Private Shared Function NewHost(ByVal name As String, Optional ByVal open As Integer = 1) As Object
        Dim app As Object
        Select Case name
            Case "Outlook" : app = New Outlook.Application
            Case "Word" : app = New Word.Application
            Case Else : app = New Excel.Application
        End Select
        Windows(app).Count = open
        Return app
    End Function

    Private Shared Function Windows(ByVal app As Object) As Object
        If TypeOf app Is Outlook.Application Then Return app.Explorers
        If TypeOf app Is Word.Application Then Return app.Documents
        Return app.Workbooks
    End Function

    Private Shared Function Bar(ByVal app As Object) As Microsoft.Office.Core.CommandBar
        ' Outlook's bars hang off ActiveExplorer, which is Nothing once Count is 0, so Bar cannot
        ' be used on an Outlook host with no window open.
        Dim bars As Microsoft.Office.Core.CommandBars = If(TypeOf app Is Outlook.Application, app.ActiveExplorer.CommandBars, app.CommandBars)
        Return bars.Item("DocTopiaWD")
    End Function

    Private Function Load(ByVal app As Object) As NOfficeAddin2003.Connect
        Dim addin As New NOfficeAddin2003.Connect
        addin.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, mCustom)
        Return addin
    End Function

    Private Shared Sub Click(ByVal app As Object, ByVal caption As String)
        ' Single throws when no button, or more than one, has the caption, so a missing or doubled
        ' caption fails the test.
        Bar(app).Controls.Single(Function(b) b.Caption = caption).Execute()
    End Sub

    ' What the stand-ins wrote since the last call.
    Private Function Lines() As String()
        Dim text As String = mOut.ToString()
        ' Clearing the buffer makes each call return only output written since the previous call.
        mOut.GetStringBuilder().Clear()
        ' RemoveEmptyEntries drops the empty piece after the final newline, so "A\r\nB\r\n" gives
        ' {"A", "B"}.
        Return text.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Theory>
    <InlineData("Outlook", "DoctopiaOutlook", "Save to Doctopia|Check Filing|Find in DocTopia|About")>
    <InlineData("Word", "DoctopiaWord", "Save to Doctopia|About")>
    <InlineData("Excel", "DocTopiaExcel", "Save to Doctopia|About")>
    Public Sub LoadBuildsTheHostsBarAndAboutReachesItsDocTopiaObject(ByVal host As String, ByVal doctopia As String, ByVal captions As String)
        Dim app As Object = NewHost(host)
        Dim addin = Load(app)

        ' The captions are compared in order, so the buttons' order on the bar is part of what is
        ' checked.
        Assert.Equal(captions, String.Join("|", Bar(app).Controls.Select(Function(b) b.Caption)))
        Assert.True(Bar(app).Visible)
        Click(app, "About")
        Assert.Equal({doctopia & ".About() version " & mVersion}, Lines())
        ' Before any DocTopia call the add-in reports 0; after a button reaches one, 1; with a
        ' foreign marker, 2.
        Assert.Equal(0, addin.IsWLActive())
    End Sub

    <Theory>
    <InlineData("Outlook", "Save to Doctopia", "DoctopiaOutlook.SaveMailToDoctopia()")>
    <InlineData("Outlook", "Check Filing", "DoctopiaOutlook.CheckMailInDoctopia(False, False)")>
    <InlineData("Outlook", "Find in DocTopia", "DoctopiaOutlook.FindMailInDoctopia()")>
    <InlineData("Word", "Save to Doctopia", "DoctopiaWord.SaveToDocTopia()")>
    <InlineData("Excel", "Save to Doctopia", "DocTopiaExcel.SaveToDocTopia()")>
    Public Sub ButtonReachesItsDocTopiaCallAndWritesTheMarker(ByVal host As String, ByVal caption As String, ByVal expected As String)
        Dim app As Object = NewHost(host)
        Dim addin = Load(app)

        Click(app, caption)
        Assert.Equal({expected & " version " & mVersion}, Lines())
        Assert.Equal(1, addin.IsWLActive())
        Assert.Equal("NOfficeAddin2003", IO.File.ReadAllText(mMarker))
    End Sub

    <Fact>
    Public Sub AnotherHostGetsNoBarAndNoCalls()
        ' A plain Object matches none of the three hosts; the add-in must write nothing and leave
        ' PATH as it was.
        Dim addin = Load(New Object)
        addin.OnBeginShutdown(mCustom)
        addin.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, mCustom)

        Assert.Empty(Lines())
        Assert.Equal(mPath, Environment.GetEnvironmentVariable("PATH"))
    End Sub

    <Theory>
    <InlineData("Outlook")>
    <InlineData("Word")>
    <InlineData("Excel")>
    Public Sub UnloadRemovesTheBar(ByVal host As String)
        Dim app As Object = NewHost(host)
        ' Unloads without OnBeginShutdown, so only OnDisconnection has to remove the bar.
        Load(app).OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, mCustom)

        Assert.Null(Bar(app))
    End Sub

    ' Outlook unloads the add-in after its last window, and the bar with it, has closed.
    <Fact>
    Public Sub OutlookUnloadsAfterItsLastWindowClosed()
        Dim app As Object = NewHost("Outlook")
        Dim addin = Load(app)
        ' Closing the last Outlook window leaves no ActiveExplorer; the test passes as long as
        ' OnDisconnection does not throw.
        Windows(app).Count = 0

        addin.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, mCustom)
    End Sub

    ' Closing the last window, document or workbook with the runtime marked active ends the runtime.
    <Theory>
    <InlineData("Outlook", 0, "DoctopiaOutlook.CloseAddin()|CClasseWDL.TermVM()")>
    <InlineData("Word", 0, "DoctopiaWord.CloseAddin()|Word.Application.DDETerminateAll()|CClasseWDL.TermVM()")>
    <InlineData("Excel", 0, "DocTopiaExcel.CloseAddin()|CClasseWDL.TermVM()")>
    <InlineData("Outlook", 1, "DoctopiaOutlook.CloseAddin()")>
    <InlineData("Word", 1, "DoctopiaWord.CloseAddin()")>
    <InlineData("Excel", 1, "DocTopiaExcel.CloseAddin()")>
    Public Sub ShutdownEndsTheRuntimeOnlyAfterTheLastWindow(ByVal host As String, ByVal open As Integer, ByVal expected As String)
        Dim app As Object = NewHost(host)
        Dim addin = Load(app)
        Click(app, "Save to Doctopia")
        ' Window count is set after the click, so the save has already run with a window open.
        Windows(app).Count = open
        ' Discards the save's output so only shutdown lines are compared.
        Lines()

        addin.OnBeginShutdown(mCustom)
        ' The version suffix is stripped from each line so the expected text can be written once
        ' per row.
        Assert.Equal(expected, String.Join("|", Lines()).Replace(" version " & mVersion, ""))
        ' The marker survives exactly when a window is still open, that is, when the runtime was
        ' not ended.
        Assert.Equal(open = 1, IO.File.Exists(mMarker))
    End Sub

    <Fact>
    Public Sub LoadRemovesALeftoverMarker()
        ' A marker holding the add-in's own name is treated as left over from an earlier run.
        IO.File.WriteAllText(mMarker, "NOfficeAddin2003")
        Load(NewHost("Word"))

        Assert.False(IO.File.Exists(mMarker))
    End Sub

    ' A marker file with other content belongs to someone else: nothing overwrites it or ends the runtime.
    <Fact>
    Public Sub AnotherMarkerIsLeftAsItIs()
        IO.File.WriteAllText(mMarker, "Other")
        Dim app As Object = NewHost("Excel")
        Dim addin = Load(app)
        Assert.Equal(2, addin.IsWLActive())

        Click(app, "Save to Doctopia")
        Windows(app).Count = 0
        Lines()
        addin.OnBeginShutdown(mCustom)

        Assert.DoesNotContain("CClasseWDL.TermVM()", Lines())
        Assert.Equal("Other", IO.File.ReadAllText(mMarker))
    End Sub

    <Fact>
    Public Sub SetAddinLocationAddsTheLocationToPathOnce()
        Dim addin As New NOfficeAddin2003.Connect
        addin.SetAddinLocation()
        Dim added As String = Environment.GetEnvironmentVariable("PATH")
        Assert.StartsWith(mPath & ";", added)
        ' Whatever follows the original PATH and its separator is the location the add-in added.
        Dim location As String = added.Substring(mPath.Length + 1)
        Assert.Contains("NOfficeAddin2003", location)

        addin.SetAddinLocation()
        Assert.Equal(added, Environment.GetEnvironmentVariable("PATH"))

        ' The same location in upper case must still count as present, so the match is
        ' case-insensitive and PATH stays unchanged.
        Dim otherCase As String = mPath & ";" & location.ToUpper()
        Environment.SetEnvironmentVariable("PATH", otherCase)
        addin.SetAddinLocation()
        Assert.Equal(otherCase, Environment.GetEnvironmentVariable("PATH"))
    End Sub
End Class
