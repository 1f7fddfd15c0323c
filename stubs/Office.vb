' Stand-in for Office (the host program) and its interop assemblies: Extensibility, Microsoft.Office.Core
' and Microsoft.Office.Interop.Outlook/Word/Excel. Office cannot be had here; this holds only the members
' that the add-in (src/) and the example host (example/) call.

Namespace Extensibility
    Public Enum ext_ConnectMode
        ext_cm_Startup = 1
    End Enum

    Public Enum ext_DisconnectMode
        ext_dm_HostShutdown = 0
    End Enum

    Public Interface IDTExtensibility2
        Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As ext_ConnectMode, ByVal AddInInst As Object, ByRef custom As Array)
        Sub OnDisconnection(ByVal RemoveMode As ext_DisconnectMode, ByRef custom As Array)
        Sub OnAddInsUpdate(ByRef custom As Array)
        Sub OnStartupComplete(ByRef custom As Array)
        Sub OnBeginShutdown(ByRef custom As Array)
    End Interface
End Namespace

Namespace Microsoft.Office.Core
    Public Enum MsoBarPosition
        msoBarTop = 1
    End Enum

    Public Enum MsoControlType
        msoControlButton = 1
    End Enum

    Public Enum MsoButtonStyle
        msoButtonIconAndCaption = 3
    End Enum

    Public Class CommandBars
        Private ReadOnly mBars As New Dictionary(Of String, CommandBar)

        Public Function Add(ByVal Name As Object, ByVal Position As Object, ByVal MenuBar As Object, ByVal Temporary As Object) As CommandBar
            Dim bar As New CommandBar(Me, CStr(Name))
            ' In this stub Add ignores Position, MenuBar and Temporary, and a name already in use
            ' silently replaces the old bar; Office raises an error instead.
            mBars(CStr(Name)) = bar
            Return bar
        End Function

        Public Function Item(ByVal Index As Object) As CommandBar
            Dim bar As CommandBar = Nothing
            ' An unknown name gives Nothing in this stub, unlike Office, which raises an error.
            mBars.TryGetValue(CStr(Index), bar)
            Return bar
        End Function

        Friend Sub Remove(ByVal Name As String)
            mBars.Remove(Name)
        End Sub
    End Class

    Public Class CommandBar
        Private ReadOnly mOwner As CommandBars
        Private ReadOnly mName As String

        Public ReadOnly Property Controls As New CommandBarControls
        Public Property Visible As Boolean

        Friend Sub New(ByVal owner As CommandBars, ByVal name As String)
            mOwner = owner
            mName = name
        End Sub

        Public Sub Delete()
            mOwner.Remove(mName)
        End Sub
    End Class

    Public Class CommandBarControls
        Inherits System.Collections.ObjectModel.Collection(Of CommandBarButton)

        Public Overloads Function Add(ByVal Type As Object, ByVal Id As Object, ByVal Parameter As Object, ByVal Before As Object, ByVal Temporary As Object) As CommandBarButton
            ' Every argument is ignored here, so a button is made whatever Type asks for.
            Dim button As New CommandBarButton
            Add(button)
            Return button
        End Function
    End Class

    Public Class CommandBarButton
        Public Property Caption As String
        Public Property Tag As String
        Public Property Style As MsoButtonStyle
        Public Property FaceId As Integer
        Public Property TooltipText As String
        Public Property BeginGroup As Boolean
        Public Property Visible As Boolean

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        ' A user's click on the button.
        Public Sub Execute()
            Dim cancelDefault As Boolean = False
            RaiseEvent Click(Me, cancelDefault)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Interop.Outlook
    Public Class Application
        Public ReadOnly Property Explorers As New Explorers
        Private ReadOnly mExplorer As New Explorer

        ' As in Outlook, there is no active explorer once the last window has closed.
        Public ReadOnly Property ActiveExplorer As Explorer
            Get
                Return If(Explorers.Count = 0, Nothing, mExplorer)
            End Get
        End Property
    End Class

    Public Class Explorers
        ''' <summary>
        ''' Count can be set in this stub, as can Documents.Count and Workbooks.Count, so callers
        ''' open and close windows by assigning it; in Office all three are read-only.
        ''' </summary>
        Public Property Count As Integer
    End Class

    Public Class Explorer
        Public ReadOnly Property CommandBars As New Microsoft.Office.Core.CommandBars
    End Class
End Namespace

Namespace Microsoft.Office.Interop.Word
    Public Class Application
        Public ReadOnly Property CommandBars As New Microsoft.Office.Core.CommandBars
        Public ReadOnly Property Documents As New Documents

        Public Sub DDETerminateAll()
            Console.WriteLine("Word.Application.DDETerminateAll()")
        End Sub
    End Class

    Public Class Documents
        Public Property Count As Integer
    End Class
End Namespace

Namespace Microsoft.Office.Interop.Excel
    Public Class Application
        Public ReadOnly Property CommandBars As New Microsoft.Office.Core.CommandBars
        Public ReadOnly Property Workbooks As New Workbooks
    End Class

    Public Class Workbooks
        Public Property Count As Integer
    End Class
End Namespace
