''' <summary>
''' The window is its own DataContext, so the XAML binds directly to Texte and Err.
''' </summary>
Public Class WindowCorrectionLigne
    Public Sub New(texte As String, err As String)

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        Me.Texte = texte
        Me.Err = err
        DataContext = Me
    End Sub

    Public Property Err As String
    Public Property Texte As String

    Private Sub ButtonAnnuler_Click(sender As Object, e As Windows.RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub ButtonValider_Click(sender As Object, e As Windows.RoutedEventArgs)
        DialogResult = True
    End Sub
End Class
