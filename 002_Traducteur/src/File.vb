' Keeps each translation file stored in the local SQL Server Compact database, plus one shared
' observable list of them for binding. The shared constructor fills that list from the Files table
' on first use of the type. AddFile stores a new file's lines inside one transaction and puts the
' entry at the front of the list, while DeleteFile removes both. A file's lines are read from
' FileContent only on first access to Lignes and then cached, and Pct and SaveFR both work from
' that cache.
Imports System.Data.SqlServerCe
Imports System.Collections.ObjectModel

Public Class File
    Inherits ObservableObject

    ''' <summary>
    ''' Views bound to this collection get change notifications from every Add, Insert and Remove
    ''' done through File.
    ''' </summary>
    Public Shared FilesList As New ObservableCollection(Of File)

    ''' <summary>
    ''' Runs once, after the FilesList initializer. Backing fields are set directly because the
    ''' properties are read-only, and going through the Title setter would issue an UPDATE. Any read
    ''' failure shows a message and shuts the application down.
    ''' </summary>
    Shared Sub New()

        Try
            Using db As New DbData
                db.CommandText = "SELECT IdFile, FileName, DateHeure, Title FROM Files"
                Using dr As SqlCeDataReader = db.ExecuteReader()
                    While dr.Read
                        Dim f As New File
                        f._IdFile = dr.GetInt64(0)
                        f._FileName = dr.GetString(1)
                        f._DateHeure = dr.GetDateTime(2)
                        f._Title = dr.GetString(3)

                        FilesList.Add(f)
                    End While
                End Using
            End Using
        Catch ex As Exception
            MsgBox("Erreur de chargement")
            Application.Current.Shutdown()
        End Try

    End Sub

    ''' <summary>
    ''' Pct is computed and has no setter, so bindings re-read it only when this raises
    ''' PropertyChanged; FileLigne does not notify on its own.
    ''' </summary>
    Public Sub RefreshPct()
        OnPropertyChanged("Pct")
    End Sub

    Private _IdFile As Long
    Public ReadOnly Property IdFile As Long
        Get
            Return _IdFile
        End Get
    End Property

    Private _FileName As String

    Public ReadOnly Property FileName As String
        Get
            Return _FileName
        End Get
    End Property

    Private _DateHeure As Date

    Public ReadOnly Property DateHeure As Date
        Get
            Return _DateHeure
        End Get
    End Property

    ''' <summary>
    ''' VB string comparison treats Nothing like "", so both count as untranslated. For example, 1
    ''' translated line out of 3 gives 100/3 = 33.333…, which rounds to 33.33 and shows as "33.33 %"
    ''' with the current culture's decimal separator.
    ''' </summary>
    Public ReadOnly Property Pct As String
        Get
            Dim nbLignesTraduites As Integer = (From l In Lignes Where l.TexteTraduit <> "" Select 1).Count
            Dim nbLignes As Integer = Lignes.Count
            Return Math.Round((nbLignesTraduites * 100) / nbLignes, 2).ToString & " %"
        End Get
    End Property

    Private _Title As String
    ''' <summary>
    ''' The database row is updated first, and only on success are the field and PropertyChanged
    ''' updated, so a failure keeps the old title.
    ''' </summary>
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            Try
                If _Title = value Then Return

                Using db As New DbData
                    db.CommandText = "UPDATE Files SET Title = @value WHERE IdFile = " & _IdFile.ToString
                    db.Parameters.Add("@value", value)
                    db.ExecuteNonquery()
                End Using

                _Title = value
                OnPropertyChanged("Title")
            Catch ex As Exception
                MsgBox("Erreur Modification titre")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Guards the first load so that concurrent first reads load the rows only once.
    ''' </summary>
    Private _Verrou As New Object
    Private _Lignes As List(Of FileLigne)
    Public ReadOnly Property Lignes As IEnumerable(Of FileLigne)
        Get
            SyncLock _Verrou
                ' The list is assigned before ChargementLignes because that method appends to it;
                ' once assigned, even a partial load stays cached and is not retried.
                If _Lignes Is Nothing Then
                    _Lignes = New List(Of FileLigne)
                    ChargementLignes()
                End If
            End SyncLock
            Return _Lignes
        End Get
    End Property

    Private Sub ChargementLignes()
        Try
            Using db As New DbData
                db.CommandText = "SELECT IdLine, header, texte, texteTraduit FROM FileContent WHERE IdFile = " & _IdFile.ToString
                Using dr As SqlCeDataReader = db.ExecuteReader()
                    While dr.Read
                        ' The translation goes through the constructor so that the
                        ' database-writing TexteTraduit setter is not triggered while loading.
                        Dim l As New FileLigne(dr.GetString(3))
                        l.IdLine = dr.GetInt64(0)
                        l.Header = dr.GetString(1)
                        l.Texte = dr.GetString(2)
                        _Lignes.Add(l)
                    End While
                End Using
            End Using
        Catch ex As Exception
            MsgBox("Erreur chargement lignes")
        End Try
    End Sub


    '///////////////////////////////
    '// Traduire Command
    '///////////////////////////////
#Region "Traduire Command"
    Private _TraduireCommand As New RelayCommand(AddressOf Traduire)

    Public ReadOnly Property TraduireCommand As RelayCommand
        Get
            Return _TraduireCommand
        End Get
    End Property

    Private Sub Traduire(ByVal param As Object)
        Dim w As New WindowTrad(Me)
        w.ShowDialog()
    End Sub
#End Region

    '///////////////////////////////
    '// SaveFR Command
    '///////////////////////////////
#Region "SaveFR Command"
    Private _SaveFRCommand As New RelayCommand(AddressOf SaveFR)

    Public ReadOnly Property SaveFRCommand As RelayCommand
        Get
            Return _SaveFRCommand
        End Get
    End Property

    ''' <summary>
    ''' Writes one "header|translation" line per cached line, the layout AddFile reads for
    ''' lignesFichierTraduit; untranslated lines come out as "header|", which AddFile skips.
    ''' </summary>
    Private Sub SaveFR(ByVal param As Object)

        Try
            'Création dialog pour enregistrement du fichier
            Dim d As New Microsoft.Win32.SaveFileDialog
            d.Title = "Chemin pour créer le fichier csv FR"

            If d.ShowDialog <> True Then Return

            'Création du buffer d'écriture
            Dim sb As New System.Text.StringBuilder(5000000)

            'Ajoute une à une les lignes
            For Each l As FileLigne In Lignes
                sb.AppendLine(l.Header & "|" & l.TexteTraduit)
            Next

            'Enregistre le fichier
            IO.File.WriteAllText(d.FileName, sb.ToString)


            'Ouvre le dossier
            Dim procinfo As New System.Diagnostics.ProcessStartInfo
            procinfo.FileName = "Explorer.exe"
            ' Explorer's /select switch opens the folder with the new file highlighted.
            procinfo.Arguments = String.Format("/Select, {0}", d.FileName)
            System.Diagnostics.Process.Start(procinfo)

        Catch ex As Exception
            MsgBox("Erreur pendant la création du fichier")
        End Try
    End Sub
#End Region

    '///////////////////////////////
    '// DeleteFile Command
    '///////////////////////////////
#Region "DeleteFile Command"
    Private _DeleteFileCommand As New RelayCommand(AddressOf DeleteFile)

    Public ReadOnly Property DeleteFileCommand As RelayCommand
        Get
            Return _DeleteFileCommand
        End Get
    End Property

    ''' <summary>
    ''' Removing the instance from FilesList is what updates bound lists.
    ''' </summary>
    Private Sub DeleteFile(ByVal p As Object)
        Using db As New DbData
            db.CommandText = "DELETE FROM Files WHERE IdFile = " & IdFile.ToString
            db.ExecuteNonquery()
        End Using

        FilesList.Remove(Me)
    End Sub
#End Region


    ''' <summary>
    ''' lignesFichier holds "header|text" lines; each optional translated line supplies the initial
    ''' translation for the line with the same header. The in-memory list changes only after the
    ''' commit.
    ''' </summary>
    Public Shared Sub AddFile(filename As String, dateheure As Date, titre As String, lignesFichier() As String, Optional lignesFichierTraduit() As String = Nothing)

        Try

            If titre = "" Then titre = filename & " " & dateheure.ToString("dd/MM/yyyy HH:mm")

            'Récupération des lignes et de la traduction
            Dim dicTraduction As New Dictionary(Of String, String)
            ' Empty translations are skipped, and for a repeated header only the first is kept:
            ' "K|bonjour" then "K|salut" keeps "bonjour"; text after a second pipe is ignored.
            If lignesFichierTraduit IsNot Nothing Then
                For Each ligne As String In lignesFichierTraduit
                    Dim lignesplit() As String = ligne.Split("|"c)
                    If lignesplit(1) = "" Then Continue For
                    If dicTraduction.ContainsKey(lignesplit(0)) Then Continue For
                    dicTraduction.Add(lignesplit(0), lignesplit(1))
                Next
            End If

            Using db As New DbData

                ' One transaction covers the Files insert and every FileContent insert, so a
                ' cancelled correction can undo them all.
                db.BeginTran()

                'Ajoute une ligne dans la table files
                db.CommandText = "INSERT INTO Files (FileName, DateHeure, Title) VALUES (@filename, @dateheure, @title)"
                db.Parameters.Add("@filename", filename)
                db.Parameters.Add("@dateheure", dateheure)
                db.Parameters.Add("@title", titre)
                db.ExecuteNonquery()

                'Récupère l'Id du fichier
                db.Parameters.Clear()
                db.CommandText = "SELECT @@IDENTITY"
                Dim id As Long = CLng(db.ExecuteScalar)

                'Ajoute les lignes
                db.Parameters.Clear()
                ' Parameters are created once and only their values change per line; the Clear
                ' calls drop the previous command's parameters from the reused collection.
                db.Parameters.Add("@IdFile", id)
                db.Parameters.Add("@header", SqlDbType.NVarChar)
                db.Parameters.Add("@texte", SqlDbType.NVarChar)
                db.Parameters.Add("@texteTraduit", SqlDbType.NVarChar)
                db.CommandText = "INSERT INTO FileContent (IdFile, header, texte, texteTraduit) VALUES (@IdFile, @header, @texte, @texteTraduit)"
                For Each ligne As String In lignesFichier

                    'Verifie que la ligne contient bien un pipe, si ce n'est pas le cas affiche un message d'erreur
                    If ligne.Contains("|") = False Then
                        ' Cancelling rolls back everything inserted so far. The corrected text is
                        ' not checked again; without a pipe, it becomes a header with empty text.
                        Dim l As New WindowCorrectionLigne(ligne, "| non trouvé, ajoutez le")

                        If l.ShowDialog = False Then
                            db.RollbackTran()
                            Return
                        End If

                        ligne = l.Texte
                    End If

                    Dim lignesplit() As String = ligne.Split("|"c)

                    db.Parameters("@header").Value = lignesplit(0)
                    Dim texte As String = ""
                    ' The header is the part before the first pipe, and the rest is joined without
                    ' its pipes: "K|a|b" gives header "K" and text "ab".
                    For i As Integer = 1 To lignesplit.Count - 1
                        texte += lignesplit(i)
                    Next
                    db.Parameters("@texte").Value = texte
                    ' Reset on every line because the parameter keeps the previous line's value.
                    db.Parameters("@texteTraduit").Value = ""


                    If dicTraduction.ContainsKey(lignesplit(0)) Then
                        db.Parameters("@texteTraduit").Value = dicTraduction(lignesplit(0))
                    End If
                    db.ExecuteNonquery()
                Next

                db.CommitTran()

                'Ajoute Le fichier dans la liste 
                Dim fichier As New File
                fichier._IdFile = id
                fichier._FileName = filename
                fichier._DateHeure = dateheure
                fichier._Title = titre
                ' Index 0 makes the new file appear first; its lines load later, on first access
                ' to Lignes.
                FilesList.Insert(0, fichier)
            End Using

        Catch ex As Exception
            GestionErreur.Trace(ex)
            MsgBox("Erreur pendant l'enregistrement du fichier")
        End Try

    End Sub

End Class
