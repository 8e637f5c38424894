' Stand-in for ComponentOne's C1SuperLabel, a commercial label control that no registry serves:
' a Windows Forms Label.
Namespace C1.Win.C1SuperTooltip
    Public Class C1SuperLabel
        Inherits System.Windows.Forms.Label
    End Class
End Namespace
