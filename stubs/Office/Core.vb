' Stand-in for Office's shared object model (Microsoft.Office.Core): command bars, their buttons and
' the ribbon interfaces, kept in memory. The host program shows them and raises their events through
' CommandBars.RaiseUpdate, CommandBarButton.Execute, RibbonControl and RibbonUI.
Imports System.Collections

Namespace Microsoft.Office.Core

    ''' <summary>The 1-based, enumerable collection every host collection is; a string index looks up by name.</summary>
    Public Class HostCollection(Of T)
        Implements IEnumerable
        Friend ReadOnly List As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As T
            Get
                If TypeOf Index Is String Then
                    Dim found = List.Where(Function(x) String.Equals(KeyOf(x), CStr(Index), StringComparison.OrdinalIgnoreCase)).ToList()
                    If found.Count = 0 Then Throw New ArgumentException("The object """ & CStr(Index) & """ could not be found.")
                    Return found(0)
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>The name a string index is matched against (Nothing: this collection has no names).</summary>
        Protected Overridable Function KeyOf(x As T) As String
            Return Nothing
        End Function

        ''' <summary>Enumerates a snapshot, so the caller may delete or move items while it walks them.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToArray().GetEnumerator()
        End Function
    End Class

    Public Enum MsoControlType
        msoControlButton = 1
    End Enum

    Public Enum MsoButtonStyle
        msoButtonIconAndCaption = 3
    End Enum

    Public Enum MsoBarPosition
        msoBarTop = 1
    End Enum

    Public Enum MsoBarProtection
        msoBarNoCustomize = 1
    End Enum

    ''' <summary>The command bars of one window; every window starts with the bar "Context Menu".</summary>
    Public Class CommandBars
        Inherits HostCollection(Of CommandBar)
        Public Event OnUpdate()

        Friend Sub New()
            Add("Context Menu")
        End Sub

        Public Function Add(Optional Name As Object = Nothing, Optional Position As Object = Nothing, Optional MenuBar As Object = Nothing, Optional Temporary As Object = Nothing) As CommandBar
            Dim bar As New CommandBar(Me, CStr(Name))
            List.Add(bar)
            Return bar
        End Function

        ''' <summary>Host side: the window's bars or their state may have changed (e.g. a context menu opens).</summary>
        Public Sub RaiseUpdate()
            RaiseEvent OnUpdate()
        End Sub

        Protected Overrides Function KeyOf(x As CommandBar) As String
            Return x.Name
        End Function
    End Class

    Public Class CommandBar
        Private ReadOnly bars As CommandBars
        Public Property Name As String
        Public Property Visible As Boolean
        Public Property Protection As MsoBarProtection
        Public ReadOnly Property Controls As New CommandBarControls()

        Friend Sub New(bars As CommandBars, name As String)
            Me.bars = bars
            Me.Name = name
        End Sub

        ''' <summary>The first control with the given tag (all controls here are buttons); Nothing when there is none.</summary>
        Public Function FindControl(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Tag As Object = Nothing, Optional Visible As Object = Nothing, Optional Recursive As Object = Nothing) As CommandBarControl
            Return Controls.List.FirstOrDefault(Function(c) Tag Is Nothing OrElse c.Tag = CStr(Tag))
        End Function

        Public Sub Delete()
            bars.List.Remove(Me)
        End Sub
    End Class

    Public Class CommandBarControls
        Inherits HostCollection(Of CommandBarControl)

        Public Function Add(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Parameter As Object = Nothing, Optional Before As Object = Nothing, Optional Temporary As Object = Nothing) As CommandBarControl
            Dim control As New CommandBarButton(Me)
            List.Add(control)
            Return control
        End Function
    End Class

    Public MustInherit Class CommandBarControl
        Private ReadOnly controls As CommandBarControls
        Public Property Tag As String = ""
        Public Property Caption As String = ""
        Public Property TooltipText As String = ""
        Public Property Priority As Integer
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property BeginGroup As Boolean

        Friend Sub New(controls As CommandBarControls)
            Me.controls = controls
        End Sub

        Public Sub Delete(Optional Temporary As Object = Nothing)
            controls.List.Remove(Me)
        End Sub
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl
        Public Property Style As MsoButtonStyle
        Public Property Picture As stdole.IPictureDisp
        Public Event Click(Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        Friend Sub New(controls As CommandBarControls)
            MyBase.New(controls)
        End Sub

        ''' <summary>Host side: the user clicked the button.</summary>
        Public Sub Execute()
            Dim cancel As Boolean
            RaiseEvent Click(Me, cancel)
        End Sub
    End Class

    Public Interface IRibbonExtensibility
        Function GetCustomUI(RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
        Sub Invalidate()
        Sub InvalidateControl(ControlID As String)
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ReadOnly Property Context As Object
        ReadOnly Property Tag As String
    End Interface

    ''' <summary>Host side: the ribbon control a callback is made for; Context is the window it sits in.</summary>
    Public Class RibbonControl
        Implements IRibbonControl
        Public ReadOnly Property Id As String Implements IRibbonControl.Id
        Public ReadOnly Property Context As Object Implements IRibbonControl.Context
        Public ReadOnly Property Tag As String Implements IRibbonControl.Tag

        Public Sub New(id As String, context As Object, tag As String)
            Me.Id = id
            Me.Context = context
            Me.Tag = tag
        End Sub
    End Class

    ''' <summary>Host side: the ribbon handed to the add-in's onLoad callback; Invalidated tells the host to
    ''' ask the callbacks again (ControlID Nothing: all controls).</summary>
    Public Class RibbonUI
        Implements IRibbonUI
        Public Event Invalidated(ControlID As String)

        Public Sub Invalidate() Implements IRibbonUI.Invalidate
            RaiseEvent Invalidated(Nothing)
        End Sub

        Public Sub InvalidateControl(ControlID As String) Implements IRibbonUI.InvalidateControl
            RaiseEvent Invalidated(ControlID)
        End Sub
    End Class

End Namespace
