' Stand-in for ComponentOne C1Input (Windows Forms controls): C1Button as a plain Windows Forms Button.
Namespace C1.Win.C1Input
    Public Enum VisualStyle
        Office2007Blue
    End Enum
    Public Class C1Button
        Inherits Button
        Implements ComponentModel.ISupportInitialize
        Public Property VisualStyleBaseStyle As VisualStyle
        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
