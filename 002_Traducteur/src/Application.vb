''' <summary>
''' Code-behind for Application.xaml. Its StartupUri opens MainWindow, so no window is created in
''' this class.
''' </summary>
Class Application

    ' L'URI de démarrage spécifié à l'aide de StartupUri dans le fichier de balises Application
    ' est utilisé pour démarrer l'application. Après le démarrage de l'application, l'URI de démarrage
    ' est utilisé pour créer une nouvelle fenêtre qui est le conteneur de niveau supérieur pour
    ' votre application. Il est déconseillé d'ouvrir la fenêtre principale de votre
    ' application à partir du code. Dans Visual Studio, vous pouvez utiliser la fenêtre Propriétés
    ' pour sélectionner le fichier de balisage de la fenêtre principale de votre application et définir son action de génération
    ' sur "ApplicationDefinition", ou modifiez le fichier App.xaml.

    ' Ouvrez la fenêtre principale de votre application dans les alternatives suivantes :
    ' - Dans le fichier de balisage de l'application, définissez la propriété StartupUri sur la fenêtre principale
    '   de telle manière que la fenêtre réelle soit le conteneur de niveau supérieur avec
    '   votre application L'exemple suivant utilise le fichier Window1.xaml que l'utilisateur 
    '   crée à l'aide de l'élément de menu Projet - Ajouter une nouvelle fenêtre.
    '   Fichier de balisage Application : <Application ... StartupUri="Window1.xaml"> 

    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()>
        Get
            ' A new AssemblyInfo is built on each read. It describes the assembly that contains
            ' this code.
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
