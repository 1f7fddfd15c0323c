' Outlook, Word or Excel loads this COM add-in, which gives whichever host it finds a top command
' bar whose buttons pass work to a matching functions object (moDLOutlook, moDLWord or moDLExcel).
' OnConnection works out the host with TryCast, builds that object, and then adds the bar and
' buttons; the WithEvents button fields route each Click to its handler. Before each call into a
' functions object, SetAddinLocation puts the add-in's folder on the process PATH. A per-process
' marker file in the temp folder, managed by SetWLActive, SetWLInActive and IsWLActive, records
' that a save, check or find action has run. OnBeginShutdown and OnDisconnection use that marker
' to decide whether to call WL.CClasseWDL.TermVM, and they remove the bar.
Imports System.Xml.XPath
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.IO
Imports MSHTML
Imports System.Web

#Region "Read me for Add-in installation and setup information."
' When run, the Add-in wizard prepared the registry for the Add-in.
' At a later time, if the Add-in becomes unavailable for reasons such as:
'   1) You moved this project to a computer other than which is was originally created on.
'   2) You chose 'Yes' when presented with a message asking if you wish to remove the Add-in.
'   3) Registry corruption.
' you will need to re-register the Add-in by building the NOfficeAddin2003Setup project, 
' right click the project in the Solution Explorer, then choose install.
#End Region

''' <summary>
'''   The object for implementing an Add-in.
''' </summary>
<GuidAttribute("D94D5224-8361-491D-BF13-55C0A2AE5855"), _
ProgIdAttribute("NOfficeAddin2003.Connect")> _
Partial Public Class Connect
    Implements Extensibility.IDTExtensibility2

#Region "IDTExtensibility2 Implementation"
    ''' <summary>
    '''		Implements the OnConnection method of the IDTExtensibility2 interface.
    '''     Receives notification that the Add-in is being loaded.
    ''' </summary>
    ''' <param term='application'>
    '''		Root object of the host application.
    ''' </param>
    ''' <param term='connectMode'>
    '''		Describes how the Add-in is being loaded.
    ''' </param>
    ''' <param term='addInInst'>
    '''		Object representing this Add-in.
    ''' </param>
    ''' <param term='custom'>
    '''		Ignored
    ''' </param>
    ''' <remarks>
    ''' When we Connect, we initialize our addin
    ''' </remarks>

    Private WithEvents moOutlookApp As Microsoft.Office.Interop.Outlook.Application
    ''' <summary>
    ''' Host references are all reset in OnConnection and then set by TryCast, so each one stays
    ''' Nothing unless the host object supports that application interface; every later branch tests
    ''' them to learn which host is running.
    ''' </summary>
    Private WithEvents moWordApp As Microsoft.Office.Interop.Word.Application
    Private WithEvents moExcelApp As Microsoft.Office.Interop.Excel.Application
    ''' <summary>
    ''' Declaring the buttons WithEvents means that assigning a button in OnConnection is enough to
    ''' wire it to the Handles clause of its Click method.
    ''' </summary>
    Private WithEvents btnOutlookSaveDocTopiaMail As Microsoft.Office.Core.CommandBarButton
    Private WithEvents btnOutlookAbout As Microsoft.Office.Core.CommandBarButton
    Private WithEvents btnOutlookTrawl As Microsoft.Office.Core.CommandBarButton
    Private WithEvents btnOutlookFind As Microsoft.Office.Core.CommandBarButton


    Private WithEvents btnWordSaveDocTopiaDoc As Microsoft.Office.Core.CommandBarButton
    Private WithEvents btnWordAbout As Microsoft.Office.Core.CommandBarButton

    Private WithEvents btnExcelSaveDocTopiaWB As Microsoft.Office.Core.CommandBarButton
    Private WithEvents btnExcelAbout As Microsoft.Office.Core.CommandBarButton


    ''' <summary>
    ''' Functions objects that do the real work for each host; they stay Nothing if their
    ''' constructor threw, and every click handler checks for that before calling in.
    ''' </summary>
    Private moDLOutlook As DocTopiaFunctions.DoctopiaOutlook
    Private moDLWord As DocTopiaFunctions.DoctopiaWord
    Private moDLExcel As DocTopiaFunctions.DocTopiaExcel

    ' A reference to the instance of the Add-in
    Private addInInstance As Object


    ''' <summary>
    ''' Shutdown checks the hosts in order: Outlook first, then Word only in the Else branch, then
    ''' Excel only in Word's Else branch. The marker is cleared and TermVM called only when the host
    ''' has no windows, documents or workbooks left open.
    ''' </summary>
    Public Sub OnBeginShutdown(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown

        ' SetAddinLocation runs before CloseAddin, as it does before every call into a functions
        ' object, so libraries can be found from the add-in folder; any failure is swallowed so
        ' shutdown carries on.
        If moDLOutlook IsNot Nothing Then
            Try
                SetAddinLocation()
                moDLOutlook.CloseAddin()
            Catch ex As System.Exception
            End Try


        End If

        moDLOutlook = Nothing

        ' Explorers.Count = 0 means the last Outlook window is gone; if windows remain, or Outlook
        ' is not the host, control falls through to the Word and Excel checks.
        If moOutlookApp IsNot Nothing AndAlso moOutlookApp.Explorers.Count = 0 Then

            Try
                ' TermVM is reached only when the marker file holds this add-in's own text
                ' (IsWLActive = 1), and the marker is deleted first.
                If IsWLActive() = 1 Then
                    SetWLInActive()
                    WL.CClasseWDL.TermVM()
                End If
            Catch ex As Exception
            End Try
        Else

            If Not (moDLWord Is Nothing) Then
                Try
                    SetAddinLocation()

                    moDLWord.CloseAddin()
                Catch ex As Exception

                End Try

            End If

            moDLWord = Nothing

            ' With no documents open, any DDE conversations are ended before the marker check;
            ' errors from that call are ignored.
            If Not (moWordApp Is Nothing) AndAlso moWordApp.Documents.Count = 0 Then
                Try
                    moWordApp.DDETerminateAll()
                Catch ex As Exception
                End Try

                If IsWLActive() = 1 Then
                    SetWLInActive()
                    WL.CClasseWDL.TermVM()

                End If
            Else

                If Not (moDLExcel Is Nothing) Then
                    Try
                        SetAddinLocation()

                        moDLExcel.CloseAddin()
                    Catch ex As Exception

                    End Try

                End If

                moDLExcel = Nothing
                ' Like the Word branch, this runs only when no workbooks remain open.
                If Not (moExcelApp Is Nothing) AndAlso moExcelApp.Workbooks.Count = 0 Then
                    Try
                        If IsWLActive() = 1 Then
                            SetWLInActive()
                            WL.CClasseWDL.TermVM()

                        End If
                    Catch ex As Exception

                    End Try

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Required by IDTExtensibility2; there is nothing to do here.
    ''' </summary>
    Public Sub OnAddInsUpdate(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    ''' <summary>
    ''' Required by IDTExtensibility2; all setup happens in OnConnection.
    ''' </summary>
    Public Sub OnStartupComplete(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete

    End Sub

    ''' <summary>
    ''' Unloading deletes the add-in's bar from each host that is present and drops the functions
    ''' objects. The final GC.Collect releases the runtime wrappers that still point at COM objects.
    ''' </summary>
    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        'clean up if unloading

        Dim commandBars As Microsoft.Office.Core.CommandBars

        If Not moOutlookApp Is Nothing Then
            ' Outlook bars belong to the active explorer window, not to the application as in Word
            ' and Excel; once the last window has closed there is none, and its bar went with it.
            If Not moOutlookApp.ActiveExplorer Is Nothing Then
                commandBars = moOutlookApp.ActiveExplorer.CommandBars
                If Not commandBars.Item("DocTopiaWD") Is Nothing Then
                    commandBars.Item("DocTopiaWD").Delete()
                End If
            End If

            moDLOutlook = Nothing
        End If

        If Not moWordApp Is Nothing Then
            ' Word and Excel keep their bars on the application, so the same lookup-and-delete is
            ' done directly on CommandBars.
            commandBars = moWordApp.CommandBars
            If Not commandBars.Item("DocTopiaWD") Is Nothing Then
                commandBars.Item("DocTopiaWD").Delete()
            End If

            moDLWord = Nothing

        End If

        If Not moExcelApp Is Nothing Then
            commandBars = moExcelApp.CommandBars
            If Not commandBars.Item("DocTopiaWD") Is Nothing Then
                commandBars.Item("DocTopiaWD").Delete()
            End If

            moDLExcel = Nothing

        End If

        'We must delete our commandbars to ensure nothing refers to the COM DLL when our
        'Addin is unloaded by the Designer.

        System.GC.Collect()
    End Sub


    ''' <summary>
    ''' Connection clears any marker left by this add-in and detects the host. It prepares the PATH
    ''' before building the functions object, because that constructor runs only after
    ''' SetAddinLocation. It then builds one temporary top bar per host and fills in its buttons.
    ''' </summary>
    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnConnection
        ' A marker still holding this add-in's text (result 1) is deleted at start-up; a marker
        ' with other content (result 2) is left alone.
        If IsWLActive() = 1 Then
            SetWLInActive()
        End If


        moOutlookApp = Nothing
        moWordApp = Nothing
        moExcelApp = Nothing

        Try
            ' TryCast gives Nothing rather than throwing when the host does not support the
            ' interface, so only the matching host field ends up set.
            moOutlookApp = TryCast(application, Microsoft.Office.Interop.Outlook.Application)

        Catch ex As System.Exception

        End Try

        Try
            moWordApp = TryCast(application, Microsoft.Office.Interop.Word.Application)
        Catch ex As System.Exception

        End Try

        Try
            moExcelApp = TryCast(application, Microsoft.Office.Interop.Excel.Application)
        Catch ex As System.Exception

        End Try

        ' When none of the three hosts is recognised, the add-in does nothing at all: no bar, no
        ' functions object and no PATH change.
        If (moOutlookApp Is Nothing) And (moWordApp Is Nothing) And (moExcelApp Is Nothing) Then

            Exit Sub

        End If

        addInInstance = addInInst

        SetAddinLocation()


        If Not (moOutlookApp Is Nothing) Then
            Try
                ' The add-in's own assembly version string is passed to the functions object along
                ' with the host application.
                moDLOutlook = New DocTopiaFunctions.DoctopiaOutlook(My.Application.Info.Version.ToString, moOutlookApp)
            Catch ex As System.Exception
            End Try
            Dim dbCommandBars As Microsoft.Office.Core.CommandBars
            Dim bCommandBar As Microsoft.Office.Core.CommandBar
            dbCommandBars = Nothing
            Try
                ' The bar is taken from the active explorer window. If there is none,
                ' dbCommandBars stays Nothing, and the Add below throws into the catch, so no
                ' buttons are made.
                dbCommandBars = moOutlookApp.ActiveExplorer.CommandBars
            Catch ex As Exception
            End Try


            Try
                ' Under the Office CommandBars.Add signature, the arguments are name, top
                ' position, not a menu bar, and temporary. A temporary bar is not saved by Office,
                ' which is why it is rebuilt on every connection.
                bCommandBar = dbCommandBars.Add("DocTopiaWD", Microsoft.Office.Core.MsoBarPosition.msoBarTop, False, True)


                ' Controls.Add appends in call order, so the bar reads Save, Check Filing, Find,
                ' About. The last argument True makes each button temporary as well.
                btnOutlookSaveDocTopiaMail = TryCast(bCommandBar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, System.Reflection.Missing.Value, _
                    System.Reflection.Missing.Value, System.Reflection.Missing.Value, _
                True), Microsoft.Office.Core.CommandBarButton)
                ' Setup the properties of the command bar button.

                btnOutlookTrawl = TryCast(bCommandBar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, System.Reflection.Missing.Value, _
                    System.Reflection.Missing.Value, System.Reflection.Missing.Value, _
                True), Microsoft.Office.Core.CommandBarButton)

                btnOutlookFind = TryCast(bCommandBar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, System.Reflection.Missing.Value, _
                    System.Reflection.Missing.Value, System.Reflection.Missing.Value, _
                True), Microsoft.Office.Core.CommandBarButton)

                btnOutlookAbout = TryCast(bCommandBar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, System.Reflection.Missing.Value, _
                    System.Reflection.Missing.Value, System.Reflection.Missing.Value, _
                True), Microsoft.Office.Core.CommandBarButton)


                With btnOutlookSaveDocTopiaMail
                    .Caption = "Save to Doctopia"
                    ' Each button has a different Tag. Office raises Click for every control that
                    ' shares a tag, so distinct tags keep one button from firing another's
                    ' handler.
                    .Tag = "Save DocTopia Mail [WD]"
                    .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                    .FaceId = 721
                    .TooltipText = "Save To DocTopia"
                    ' BeginGroup = True draws a separator before each button.
                    .BeginGroup = True
                    .Visible = True
                End With
                With btnOutlookAbout
                    .Caption = "About"
                    .Tag = "About DocTopia Mail [WD]"
                    .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                    .FaceId = 49
                    .TooltipText = "About DocTopia Office Integration"
                    .BeginGroup = True
                    .Visible = True
                End With
                With btnOutlookTrawl
                    .Caption = "Check Filing"
                    .Tag = "Check Inbox [WD]"
                    .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                    .FaceId = 527
                    .TooltipText = "Check Inbox for Assigned Documents"
                    .BeginGroup = True
                    .Visible = True
                End With
                With btnOutlookFind
                    .Caption = "Find in DocTopia"
                    .Tag = "Find [WD]"
                    .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                    .FaceId = 3056
                    .TooltipText = "Find Document In DocTopia"
                    .BeginGroup = True
                    .Visible = True
                End With
                ' The bar is created hidden and shown only after all its buttons are set up; any
                ' failure in this block leaves the host without a working bar, silently.
                bCommandBar.Visible = True

            Catch ex As System.Exception

            End Try

        End If


        If Not (moWordApp Is Nothing) Then
            Try
                moDLWord = New DocTopiaFunctions.DoctopiaWord(My.Application.Info.Version.ToString, moWordApp)


            Catch ex As System.Exception
            End Try


            Dim dbCommandBars As Microsoft.Office.Core.CommandBars
            Dim bCommandBar As Microsoft.Office.Core.CommandBar
            dbCommandBars = Nothing
            Try
                ' Any failure here leaves dbCommandBars Nothing, and the next Try then fails
                ' without any message.
                dbCommandBars = moWordApp.CommandBars
            Catch ex As Exception
            End Try


            Try
                bCommandBar = dbCommandBars.Add("DocTopiaWD", Microsoft.Office.Core.MsoBarPosition.msoBarTop, False, True)


                btnWordSaveDocTopiaDoc = TryCast(bCommandBar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, System.Reflection.Missing.Value, _
                    System.Reflection.Missing.Value, System.Reflection.Missing.Value, _
                True), Microsoft.Office.Core.CommandBarButton)
                btnWordAbout = TryCast(bCommandBar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, System.Reflection.Missing.Value, _
                    System.Reflection.Missing.Value, System.Reflection.Missing.Value, _
                True), Microsoft.Office.Core.CommandBarButton)


                With btnWordSaveDocTopiaDoc
                    .Caption = "Save to Doctopia"
                    .Tag = "Save DocTopia Word [WD]"
                    .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                    .FaceId = 721
                    .TooltipText = "Save To DocTopia"
                    .BeginGroup = True
                    .Visible = True
                End With
                With btnWordAbout
                    .Caption = "About"
                    .Tag = "About DocTopia Word [WD]"
                    .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                    .FaceId = 49
                    .TooltipText = "About DocTopia Office Integration"
                    .BeginGroup = True
                    .Visible = True
                End With
                bCommandBar.Visible = True

            Catch ex As System.Exception

            End Try
        End If


        If Not (moExcelApp Is Nothing) Then

            Try
                ' Excel follows the same steps as Word: functions object first, then a temporary
                ' bar holding a Save button and an About button.
                moDLExcel = New DocTopiaFunctions.DocTopiaExcel(My.Application.Info.Version.ToString, moExcelApp)

            Catch ex As System.Exception

            End Try

            Dim dbCommandBars As Microsoft.Office.Core.CommandBars
            Dim bCommandBar As Microsoft.Office.Core.CommandBar
            dbCommandBars = Nothing
            Try
                dbCommandBars = moExcelApp.CommandBars
            Catch ex As Exception
            End Try


            Try
                bCommandBar = dbCommandBars.Add("DocTopiaWD", Microsoft.Office.Core.MsoBarPosition.msoBarTop, False, True)


                btnExcelSaveDocTopiaWB = TryCast(bCommandBar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, System.Reflection.Missing.Value, _
                    System.Reflection.Missing.Value, System.Reflection.Missing.Value, _
                True), Microsoft.Office.Core.CommandBarButton)
                btnExcelAbout = TryCast(bCommandBar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, System.Reflection.Missing.Value, _
                    System.Reflection.Missing.Value, System.Reflection.Missing.Value, _
                True), Microsoft.Office.Core.CommandBarButton)

                ' Setup the properties of the command bar button.
                With btnExcelSaveDocTopiaWB
                    .Caption = "Save to Doctopia"
                    .Tag = "Save DocTopia Excel [WD]"
                    .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                    .FaceId = 721
                    .TooltipText = "Save To DocTopia"
                    .BeginGroup = True
                    .Visible = True
                End With
                With btnExcelAbout
                    .Caption = "About"
                    .Tag = "About DocTopia Excel [WD]"
                    .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                    .FaceId = 49
                    .TooltipText = "About DocTopia Office Integration"
                    .BeginGroup = True
                    .Visible = True
                End With
                ' Now make the CommandBar visible after creating it.
                bCommandBar.Visible = True

            Catch ex As System.Exception

            End Try
        End If


    End Sub

    ''' <summary>
    ''' About only guards, sets the PATH and calls in; unlike the other actions it does not write
    ''' the marker file.
    ''' </summary>
    Private Sub btnOutlookAbout_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnOutlookAbout.Click

        If moDLOutlook Is Nothing Then
            Exit Sub
        End If

        Try
            SetAddinLocation()
            moDLOutlook.About()

        Catch ex As System.Exception
            MsgBox(ex.ToString() & ": " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Save marks the process as active (SetWLActive) before calling, so shutdown will later call
    ''' TermVM for this process. Exceptions are shown to the user rather than escaping into the
    ''' host.
    ''' </summary>
    Private Sub btnOutlookSaveDocTopiaMail_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnOutlookSaveDocTopiaMail.Click

        If moDLOutlook Is Nothing Then
            Exit Sub
        End If
        SetAddinLocation()
        SetWLActive()
        Try
            moDLOutlook.SaveMailToDoctopia()
        Catch ex As System.Exception
            MsgBox(ex.ToString() & ": " & ex.Message)
        End Try
    End Sub


    Private Sub btnOutlookTrawl_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnOutlookTrawl.Click
        If moDLOutlook Is Nothing Then
            Exit Sub
        End If
        SetAddinLocation()
        SetWLActive()

        Try
            ' Both flags are passed as False; what they select is decided inside the functions
            ' object.
            moDLOutlook.CheckMailInDoctopia(False, False)

        Catch ex As System.Exception
            MsgBox(ex.ToString() & ": " & ex.Message)
        End Try


    End Sub

    Private Sub btnOutlookFind_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnOutlookFind.Click

        If moDLOutlook Is Nothing Then
            Exit Sub
        End If

        SetAddinLocation()

        SetWLActive()
        Try

            moDLOutlook.FindMailInDoctopia()
        Catch ex As Exception
            MsgBox(ex.ToString() & ": " & ex.Message)


        End Try


    End Sub


    Private Sub btnWordAbout_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnWordAbout.Click

        If moDLWord Is Nothing Then
            Exit Sub
        End If

        Try
            SetAddinLocation()
            moDLWord.About()

        Catch ex As System.Exception
            MsgBox(ex.ToString() & ": " & ex.Message)
        End Try

    End Sub

    Private Sub btnWordSaveDocTopiaDoc_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnWordSaveDocTopiaDoc.Click


        If moDLWord Is Nothing Then
            Exit Sub
        End If
        SetAddinLocation()
        SetWLActive()

        Try
            moDLWord.SaveToDocTopia()

        Catch ex As System.Exception
            MsgBox(ex.ToString() & ": " & ex.Message)
        End Try


    End Sub


    Private Sub btnExcelAbout_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnExcelAbout.Click

        If moDLExcel Is Nothing Then
            Exit Sub
        End If

        Try
            SetAddinLocation()
            moDLExcel.About()

        Catch ex As System.Exception
            MsgBox(ex.ToString() & ": " & ex.Message)
        End Try

    End Sub

    Private Sub btnExcelSaveDocTopiaWB_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnExcelSaveDocTopiaWB.Click

        If moDLExcel Is Nothing Then
            Exit Sub
        End If

        ' Here the marker is written before SetAddinLocation, whereas the other handlers set the
        ' PATH first; both still happen before SaveToDocTopia.
        SetWLActive()

        Try
            SetAddinLocation()
            moDLExcel.SaveToDocTopia()

        Catch ex As System.Exception
            MsgBox(ex.ToString() & ": " & ex.Message)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Writes this add-in's text to a per-process marker file, but only when none is found
    ''' (IsWLActive = 0), so a marker holding other text (result 2) is never overwritten.
    ''' </summary>
    Public Sub SetWLActive()
        If Me.IsWLActive = 0 Then
            Try
                Dim pid As Integer = Process.GetCurrentProcess().Id

                ' The file name includes the process id. For example, process 4312 writes
                ' WLOffice4312.txt under Path.GetTempPath, which ends in a separator, so two
                ' Office processes never share a marker.
                System.IO.File.WriteAllText(Path.GetTempPath + "WLOffice" + pid.ToString + ".txt", "NOfficeAddin2003")
            Catch ex As System.Exception

            End Try

        End If
    End Sub
    ''' <summary>
    ''' Deletes the marker file whatever it contains; callers check IsWLActive = 1 first.
    ''' File.Delete does not throw for a missing file, and any other error is swallowed.
    ''' </summary>
    Public Sub SetWLInActive()
        Try
            Dim pid As Integer = Process.GetCurrentProcess().Id

            System.IO.File.Delete(Path.GetTempPath + "WLOffice" + pid.ToString + ".txt")
        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when there is no marker, or when it is empty or cannot be read; 1 when it holds
    ''' exactly this add-in's text; and 2 for any other content.
    ''' </summary>
    Public Function IsWLActive() As Integer

        Dim pid As Integer
        Try
            pid = Process.GetCurrentProcess().Id

        Catch ex As System.Exception
            Return 0
        End Try

        Dim sText As String
        sText = ""
        Try


            sText = System.IO.File.ReadAllText(Path.GetTempPath + "WLOffice" + pid.ToString + ".txt")

        Catch ex As Exception

        End Try

        ' A failed read leaves sText as "", so a missing file and an unreadable file both count as
        ' not active.
        If sText = "" Then
            Return 0
        ElseIf sText = "NOfficeAddin2003" Then

            Return 1
        Else
            Return 2
        End If

    End Function

    ''' <summary>
    ''' Finds the folder to add to the PATH, trying three sources in turn: the executing assembly's
    ''' folder, then the current directory, then the 32-bit system folder. The first non-empty
    ''' result is passed to AddPathToEnvPath.
    ''' </summary>
    Public Sub SetAddinLocation()

        Dim sPath As String
        Dim iPos As Integer

        sPath = ""

        Try
            sPath = New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath

            ' Cutting at the last backslash drops the file name, so C:\Addins\NOfficeAddin2003.dll
            ' becomes C:\Addins.
            iPos = sPath.LastIndexOf("\")

            If iPos >= 0 Then
                sPath = sPath.Substring(0, iPos)
            End If

        Catch ex As System.Exception

        End Try
        If sPath = "" Then
            Try

                sPath = System.IO.Directory.GetCurrentDirectory()

            Catch ex As System.Exception


            End Try
        End If
        If sPath = "" Then
            Try

                sPath = Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)

            Catch ex As System.Exception
                sPath = ""

            End Try
        End If

        If sPath <> "" Then

            ' With the folder on the process PATH, libraries loaded later by name from that folder
            ' can be found through the normal Windows search order.
            AddPathToEnvPath(sPath)

            Exit Sub
        End If


    End Sub

    ''' <summary>
    ''' Appends sPath to this process's PATH unless it is already there, using a case-insensitive
    ''' match; only the current process is affected. Errors are shown in a message box.
    ''' </summary>
    Private Sub AddPathToEnvPath(ByVal sPath As String)

        Dim sOrigEnvPath As String

        Try
            If sPath <> "" Then

                sOrigEnvPath = System.Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process)
                ' Adding ";" to the copy means the last entry also ends in ";", so the search for
                ' sPath plus ";" can match an entry at the end as well as one in the middle. If
                ' PATH is unset, the copy is just ";".
                sOrigEnvPath = sOrigEnvPath & ";"

                ' Example: PATH "C:\Windows" and sPath "C:\Addins". The text "c:\windows;" does
                ' not contain "c:\addins;", so PATH becomes "C:\Windows;C:\Addins". On a second
                ' call the test text is "c:\windows;c:\addins;", the match is found, and PATH is
                ' left unchanged.
                If sOrigEnvPath.ToLower.IndexOf((sPath & ";").ToLower) < 0 Then

                    sOrigEnvPath = sOrigEnvPath & sPath
                    Environment.SetEnvironmentVariable("PATH", sOrigEnvPath, EnvironmentVariableTarget.Process)

                End If

            End If
        Catch ex As Exception
            MsgBox(ex.ToString & " - " & ex.Message, MsgBoxStyle.OkOnly, Nothing)

        End Try

    End Sub

End Class
