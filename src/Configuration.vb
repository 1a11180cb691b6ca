Option Compare Text

Public Class Configuration
    ''' <summary>A first check, a recheck asked for by the user, and the server's answer.</summary>
    Public Shared ReadOnly MESSAGE_TYPES() As String = {"check", "recheck", "result"}
    ''' <summary>Picture files under images\commandbar, one per toolbar button.</summary>
    Public Shared ReadOnly BUTTON_PICTURE_NAMES() As String = {"spamato"}
End Class
