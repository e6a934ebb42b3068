Namespace DORDARO
'Hinweisfenster unten rechts, gefüllt von fct_show_popup, geschlossen über das NotifyIcon
Public Class JALNODOR_popup

    Public m_type As String = ""

End Class
End Namespace
