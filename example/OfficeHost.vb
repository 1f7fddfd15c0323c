' Does Office's part for the add-in: opens a host with one window, document or workbook, loads the
' add-in by its ProgId, clicks the DocTopiaWD bar's buttons or closes windows as the arguments say,
' then shuts the host down and unloads the add-in.
' Usage: OfficeHost.exe HOST [ACTION ...]   HOST is Outlook, Word, Excel or any other name;
' an ACTION is a button's caption, or "close".
Module OfficeHost
    Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.WriteLine("Usage: OfficeHost.exe HOST [ACTION ...]")
            Exit Sub
        End If

        Dim app As Object = New Object
        Dim bars As Microsoft.Office.Core.CommandBars = Nothing
        Dim windows As Object = Nothing
        Select Case args(0)
            Case "Outlook"
                Dim outlook As New Microsoft.Office.Interop.Outlook.Application
                outlook.Explorers.Count = 1
                app = outlook : bars = outlook.ActiveExplorer.CommandBars : windows = outlook.Explorers
            Case "Word"
                Dim word As New Microsoft.Office.Interop.Word.Application
                app = word : bars = word.CommandBars : windows = word.Documents
            Case "Excel"
                Dim excel As New Microsoft.Office.Interop.Excel.Application
                app = excel : bars = excel.CommandBars : windows = excel.Workbooks
        End Select
        If windows IsNot Nothing Then windows.Count = 1

        ' Office loads the registered add-in's assembly, then makes the add-in by its ProgId.
        System.Reflection.Assembly.Load("NOfficeAddin2003")
        Dim addin As Extensibility.IDTExtensibility2 = CreateObject("NOfficeAddin2003.Connect")
        Dim custom As Array = New Object() {}
        addin.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, custom)
        addin.OnStartupComplete(custom)

        Dim bar As Microsoft.Office.Core.CommandBar = Nothing
        If bars IsNot Nothing Then bar = bars.Item("DocTopiaWD")
        If bar Is Nothing Then
            Console.WriteLine("No DocTopiaWD bar in " & args(0))
        Else
            Console.WriteLine("DocTopiaWD bar: " & String.Join(" | ", bar.Controls.Select(Function(b) b.Caption)))
        End If

        For Each action As String In args.Skip(1)
            Dim button As Microsoft.Office.Core.CommandBarButton = Nothing
            If bar IsNot Nothing Then button = bar.Controls.FirstOrDefault(Function(b) b.Caption = action)
            If action = "close" AndAlso windows IsNot Nothing Then
                windows.Count -= 1
                Console.WriteLine("Closed one; " & windows.Count & " left open")
            ElseIf button Is Nothing Then
                Console.WriteLine("No button """ & action & """")
            Else
                Console.WriteLine("Click """ & action & """")
                button.Execute()
            End If
        Next

        addin.OnBeginShutdown(custom)
        addin.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
        ' An Outlook bar closes with its window.
        If TypeOf app Is Microsoft.Office.Interop.Outlook.Application AndAlso windows.Count = 0 Then bars = Nothing
        Console.WriteLine("DocTopiaWD bar after unload: " & If(bars IsNot Nothing AndAlso bars.Item("DocTopiaWD") IsNot Nothing, "still there", "gone"))
    End Sub
End Module
