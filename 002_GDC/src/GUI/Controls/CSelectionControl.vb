Namespace GUI.Controls
''' <summary>
''' Pairs a caption label with a drop-down list, both public fields docked left.
''' </summary>
Public Class CSelectionControl


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows.Forms Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

End Class
End Namespace
