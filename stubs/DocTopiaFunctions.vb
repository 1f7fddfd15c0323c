' Stand-in for the DocTopia functions library (DocTopiaFunctions, the DocTopia client) and its WL runtime
' (WL.CClasseWDL). Neither can be had here. Each call writes one line to standard output naming the class,
' the call, its arguments and the add-in version the object was made with; nothing is really saved or found.

Namespace DocTopiaFunctions
    Public MustInherit Class DocTopiaObject
        Private ReadOnly mVersion As String

        Protected Sub New(ByVal version As String)
            mVersion = version
        End Sub

        Protected Sub Report(ByVal callText As String)
            Console.WriteLine(Me.GetType().Name & "." & callText & " version " & mVersion)
        End Sub

        Public Sub About()
            Report("About()")
        End Sub

        Public Sub CloseAddin()
            Report("CloseAddin()")
        End Sub
    End Class

    Public Class DoctopiaOutlook
        Inherits DocTopiaObject

        Public Sub New(ByVal version As String, ByVal app As Microsoft.Office.Interop.Outlook.Application)
            MyBase.New(version)
        End Sub

        Public Sub SaveMailToDoctopia()
            Report("SaveMailToDoctopia()")
        End Sub

        Public Sub CheckMailInDoctopia(ByVal first As Boolean, ByVal second As Boolean)
            Report("CheckMailInDoctopia(" & first & ", " & second & ")")
        End Sub

        Public Sub FindMailInDoctopia()
            Report("FindMailInDoctopia()")
        End Sub
    End Class

    Public Class DoctopiaWord
        Inherits DocTopiaObject
        Private ReadOnly mApp As Microsoft.Office.Interop.Word.Application

        Public Sub New(ByVal version As String, ByVal app As Microsoft.Office.Interop.Word.Application)
            MyBase.New(version)
            mApp = app
        End Sub

        Public Sub SaveToDocTopia()
            If mApp.Documents.Count = 0 Then Throw New InvalidOperationException("No document is open to save.")
            Report("SaveToDocTopia()")
        End Sub
    End Class

    Public Class DocTopiaExcel
        Inherits DocTopiaObject
        Private ReadOnly mApp As Microsoft.Office.Interop.Excel.Application

        Public Sub New(ByVal version As String, ByVal app As Microsoft.Office.Interop.Excel.Application)
            MyBase.New(version)
            mApp = app
        End Sub

        Public Sub SaveToDocTopia()
            If mApp.Workbooks.Count = 0 Then Throw New InvalidOperationException("No workbook is open to save.")
            Report("SaveToDocTopia()")
        End Sub
    End Class
End Namespace

Namespace WL
    Public Class CClasseWDL
        ' Ends the WL runtime.
        Public Shared Sub TermVM()
            Console.WriteLine("CClasseWDL.TermVM()")
        End Sub
    End Class
End Namespace
