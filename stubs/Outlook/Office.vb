' Stand-in for Office's command bars (Microsoft.Office.Core), with only the members that
' spamato4outlook calls.
Option Compare Text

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
        Inherits List(Of CommandBar)

        ''' <summary>
        ''' Position, MenuBar and Temporary are ignored; in Office they place the bar and decide
        ''' whether it is kept after Office closes.
        ''' </summary>
        Public Overloads Function Add(ByVal Name As String, ByVal Position As MsoBarPosition, ByVal MenuBar As Boolean, ByVal Temporary As Boolean) As CommandBar
            Dim bar As New CommandBar
            bar.Name = Name
            MyBase.Add(bar)
            Return bar
        End Function
    End Class

    Public Class CommandBar
        Public Name As String
        Public Visible As Boolean
        Public ReadOnly Controls As New CommandBarControls
    End Class

    Public Class CommandBarControls
        Inherits List(Of CommandBarButton)

        Public Overloads Function Add(ByVal Type As MsoControlType, Optional ByVal Temporary As Boolean = False) As CommandBarButton
            Dim button As New CommandBarButton
            MyBase.Add(button)
            Return button
        End Function
    End Class

    Public Class CommandBarButton
        Public Caption As String
        Public Style As MsoButtonStyle
        Public Picture As stdole.IPictureDisp
        Public Mask As stdole.IPictureDisp

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        Public Sub Execute()
            Dim cancelDefault As Boolean = False
            RaiseEvent Click(Me, cancelDefault)
        End Sub
    End Class
End Namespace
