' Prepares the local database, then shows the shared list of files. The constructor sets the
' connection string, creates the database if it is missing and upgrades its schema. Only then does
' it bind to ListeFichiers, whose first read loads File's list from that schema. It then checks
' online for a newer version, which can start an updater and shut down, and, once per database,
' passes the user and machine names to Mail.Send.
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Net
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow

    ''' <summary>
    ''' Both paths sit beside the entry executable, so each install folder has its own database and
    ''' updater.
    ''' </summary>
    Private Shared _SqlPath As String = System.IO.Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location), "bdd.sdf")
    ''' <summary>
    ''' Shown in the title and compared as a string with the downloaded latest version.
    ''' </summary>
    Private Shared _Version As String = "1.61"
    Private Shared _UpdateAppliPath As String = System.IO.Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location), "UpdateApplication.exe")

    Public Sub New()

        ' Cet appel est requis par la conception du concepteur.
        InitializeComponent()

        ' Connexion de la base
        DbData.ConnectionString = "Data Source=" + _SqlPath

        'Création ou vérification de la base
        If System.IO.File.Exists(_SqlPath) = False AndAlso CreateBase() = False Then
            MsgBox("Erreur pendant la création de la base de données")
            Application.Current.Shutdown()
            ' Shutdown does not leave the constructor, so this Return stops the remaining steps.
            Return
        End If

        'Vérification et mise à jour éventuelle de la base
        If MajBase() = False Then Return

        'Affiche la version en titre et début de bare de menu
        Me.Title = "Traducteur v" & _Version
        Me.ButtonVersion.Content = "v" & _Version

        'Charge la liste des fichiers
        Me.DataContext = Me

        'Vérifie si mise a jour nécéssaire
        VerifMaj()

        VerifInfosSended()

    End Sub

    '////////////////////////////////
    '// maj de la base
    '////////////////////////////////
#Region "Maj de la base"


    '////////////////////////////////
    '// Création de la base
    '////////////////////////////////
#Region "Création base de données vierge"
    ''' <summary>
    ''' Creates the .sdf file and the two original tables; MajBase then upgrades them on the same
    ''' start, since no Settings table exists yet.
    ''' </summary>
    Private Shared Function CreateBase() As Boolean

        Try
            Using engine As New SqlCeEngine(DbData.ConnectionString)
                engine.CreateDatabase()
            End Using
            Using db = New DbData
                db.CommandText = "CREATE TABLE Files (IdFile bigint identity PRIMARY KEY, FileName nvarchar(200), DateHeure datetime, Title nvarchar(200))"
                db.ExecuteNonquery()
                db.CommandText = "CREATE TABLE FileContent (IdLine bigint identity PRIMARY KEY, IdFile bigint, header nvarchar(1000), texte nvarchar(4000), texteTraduit nvarchar(4000))"
                db.ExecuteNonquery()
            End Using
            Return True
        Catch ex As Exception
            GestionErreur.Trace(ex)
            Return False
        End Try

    End Function
#End Region

    '////////////////////////////////
    '// Mise a jour de la base
    '////////////////////////////////
#Region "Mise a jour de la base"
    ''' <summary>
    ''' The 1.1 and 1.3 steps are chosen by checking for the Settings table and the
    ''' FileContentHeader index. Any version below 1.6 is then raised to 1.6, and the stored version
    ''' picks the last step. On a fresh database: the 1.1 step stores 1.1, the index is created, 1.1
    ''' becomes 1.6, and the 1.6 step stores 1.61. Later starts read 1.61, which matches no case.
    ''' </summary>
    Private Shared Function MajBase() As Boolean
        Try
            Using db = New DbData

                'Test presence de version
                Dim majversion As Decimal
                db.CommandText = "SELECT 1 FROM INFORMATION_SCHEMA.Tables WHERE TABLE_NAME = 'Settings'"
                Using dr As SqlCeDataReader = db.ExecuteReader
                    If dr.Read = False Then
                        MajBase(1.1D)
                    End If
                End Using

                'Test presence d'index (table FileContent)
                db.CommandText = "SELECT 1 FROM INFORMATION_SCHEMA.INDEXES WHERE INDEX_NAME = 'FileContentHeader'"
                Using dr As SqlCeDataReader = db.ExecuteReader
                    If dr.Read = False Then
                        MajBase(1.3D)
                    End If
                End Using

                'Version inferieure à 1.6
                db.CommandText = "UPDATE Settings SET Version = 1.6 WHERE Version < 1.6"
                db.ExecuteNonquery()

                'Recupere la version
                db.CommandText = "SELECT Version FROM Settings"
                ' Decimal equality ignores scale, so a stored 1.600 matches 1.6D.
                majversion = CDec(db.ExecuteScalar)

                MajBase(majversion)

            End Using
            Return True
        Catch ex As Exception
            GestionErreur.Trace(ex)
            MsgBox("Erreur mise à jour de la base de données")
            Application.Current.Shutdown()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each case is one schema step; values without a case do nothing.
    ''' </summary>
    Private Shared Sub MajBase(v As Decimal)
        Select Case v

            'Upgrade pour la version 1.1
            Case 1.1D
                Using db = New DbData
                    db.CommandText = "CREATE TABLE Settings (Version decimal(6,3))"
                    db.ExecuteNonquery()
                    db.CommandText = "INSERT INTO Settings VALUES (1.1)"
                    db.ExecuteNonquery()
                    db.CommandText = "ALTER TABLE FileContent ALTER COLUMN texte ntext"
                    db.ExecuteNonquery()
                    db.CommandText = "ALTER TABLE FileContent ALTER COLUMN texteTraduit ntext"
                    db.ExecuteNonquery()
                End Using

            'Upgrade pour la version 1.3
            Case 1.3D
                Using db = New DbData
                    db.CommandText = "CREATE INDEX FileContentHeader ON FileContent (header)"
                    db.ExecuteNonquery()
                End Using

            'Upgrade pour la version 1.61
            Case 1.6D
                Using db = New DbData
                    db.CommandText = "ALTER TABLE Settings ADD PcInfosSended bit"
                    db.ExecuteNonquery()
                    ' Storing 1.61 keeps this step from running again.
                    db.CommandText = "UPDATE SEttings SET Version = 1.61"
                    db.ExecuteNonquery()
                End Using

        End Select
    End Sub
#End Region

#End Region

    '////////////////////////////////
    '// Boutons
    '////////////////////////////////
#Region "Boutons"
    Private Sub ButtonAddFiles_Click(sender As Object, e As RoutedEventArgs)
        Dim w As New WindowAddFiles
        w.Owner = Me
        w.ShowDialog()
    End Sub

    Private Sub ButtonContact_Click(sender As Object, e As RoutedEventArgs)
        Dim w As New WindowContact
        w.Owner = Me
        w.ShowDialog()
    End Sub

    ''' <summary>
    ''' Shows the ChangeLog resource in a window sized to its content; the help button does the same
    ''' with Fonctionnement.
    ''' </summary>
    Private Sub ButtonVersion_Click(sender As Object, e As RoutedEventArgs)

        Dim w As New Window
        w.Title = "ChangeLog"
        w.WindowStartupLocation = WindowStartupLocation.CenterOwner
        w.SizeToContent = SizeToContent.WidthAndHeight

        Dim l As New Label
        l.FontSize = 14
        l.Content = My.Resources.ChangeLog
        w.Content = l

        w.Owner = Me
        w.ShowDialog()
    End Sub

    Private Sub ButtonAide_Click(sender As Object, e As RoutedEventArgs)

        Dim w As New Window
        w.Title = "Fonctionnement"
        w.WindowStartupLocation = WindowStartupLocation.CenterOwner
        w.SizeToContent = SizeToContent.WidthAndHeight

        Dim l As New Label
        l.FontSize = 14
        l.Content = My.Resources.Fonctionnement
        w.Content = l

        w.Owner = Me
        w.ShowDialog()
    End Sub

#End Region

    ''' <summary>
    ''' Exposes the shared File.FilesList, so changes made through File reach this window's
    ''' bindings.
    ''' </summary>
    Public ReadOnly Property ListeFichiers As ObservableCollection(Of File)
        Get
            Return File.FilesList
        End Get
    End Property

    '////////////////////////////////
    '// Maj Application
    '////////////////////////////////
#Region "Maj Application"
    ''' <summary>
    ''' Any downloaded text other than _Version starts the updater, not only a higher number. The
    ''' updater is extracted only if no file exists at that path. Errors are traced and shown, and
    ''' the application keeps running.
    ''' </summary>
    Public Shared Sub VerifMaj()
        ' Vérification mise a jour
        Try

            Dim client As New WebClient
            Dim lastversion As String = client.DownloadString("http://updates.example/Logiciels/Traducteur/LastVersion.txt")

            If lastversion = _Version Then
                Return
            End If

            'Copie l'application d'update au bonne endroit
            If System.IO.File.Exists(_UpdateAppliPath) = False Then
                System.IO.File.WriteAllBytes(_UpdateAppliPath, My.Resources.UpdateApplication)
            End If

            'Lance l'application d'update
            System.Diagnostics.Process.Start(_UpdateAppliPath)
            System.Windows.Application.Current.Shutdown()

        Catch ex As Exception
            GestionErreur.Trace(ex)
            MsgBox("Erreur pendant la vérification de mise à jour")
        End Try
    End Sub

    ''' <summary>
    ''' The flag is set only after Mail.Send returns, so a failed send is retried on the next start.
    ''' A NULL flag, as left by the 1.6 step, counts as not sent.
    ''' </summary>
    Private Shared Sub VerifInfosSended()
        Try

            Using db As New DbData
                db.CommandText = "SELECT PcInfosSended FROM Settings"
                Dim sended As Object = db.ExecuteScalar()

                If sended IsNot DBNull.Value AndAlso CBool(sended) Then
                    Return
                End If

                Mail.Send("used by  " + Environment.UserName + "  on  " + Environment.MachineName)

                db.CommandText = "UPDATE Settings SET PcInfosSended = 1"
                db.ExecuteNonquery()
            End Using

        Catch ex As Exception
            GestionErreur.Trace(ex)
        End Try
    End Sub

#End Region

End Class
