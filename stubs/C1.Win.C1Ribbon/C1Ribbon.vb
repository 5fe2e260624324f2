' Stand-in for ComponentOne's C1.Win.C1Ribbon, which no registry serves: only what frmLaucher uses,
' built on Windows Forms' StatusStrip and ToolStripProgressBar.
Imports System.ComponentModel
Imports System.Drawing

Public Enum VisualStyle
    Office2007Black
End Enum

Public Class ToolTipSettings
    Public Property ForeColor As Color
End Class

Public Class C1StatusBar
    Inherits StatusStrip
    Implements ISupportInitialize

    Public ReadOnly Property ToolTipSettings As New ToolTipSettings
    Public Property VisualStyle As VisualStyle

    Public ReadOnly Property RightPaneItems As ToolStripItemCollection
        Get
            Return Items
        End Get
    End Property

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        SuspendLayout()
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
        ResumeLayout()
    End Sub
End Class

Public Class RibbonProgressBar
    Inherits ToolStripProgressBar
End Class
