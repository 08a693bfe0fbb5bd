' Dialog that collects a source file, an optional second file, a title and a date, then passes
' their lines to File.AddFile. Picking a path through ParcourirCommand sets FilePath or
' FileTraduitPath on the VM, which starts a background thread that reads all lines. The FileLines
' and FileTraduitLines getters block the calling thread until that read ends, or rethrow its
' error. Valider closes with DialogResult True only when AddFile returns without throwing; any
' error is traced and shown.
Imports System.Threading
Imports Microsoft.Win32

Public Class WindowAddFiles

    ''' <summary>
    ''' The same VM instance is the DataContext, so bindings and the button handlers share its
    ''' state.
    ''' </summary>
    Private _VM As New VM

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        DataContext = _VM
    End Sub

    Private Sub ButtonAnnuler_Click(sender As Object, e As Windows.RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub ButtonValider_Click(sender As Object, e As Windows.RoutedEventArgs)
        Try
            ' In VB an unset path (Nothing) also equals "", so without a source file nothing is
            ' added and the dialog stays open.
            If _VM.FilePath = "" Then Exit Try

            ' Reading FileLines and FileTraduitLines here can block the UI thread until the
            ' background reads finish.
            File.AddFile(IO.Path.GetFileName(_VM.FilePath), _VM.DateTime, _VM.Title, _VM.FileLines, _VM.FileTraduitLines)
            DialogResult = True
        Catch ex As Exception
            GestionErreur.Trace(ex)
            MsgBox("Erreur")
        End Try
    End Sub

#Region " VM "

    Public Class VM
        Inherits ObservableObject

        Private _ThreadLoadFile As Thread
        Private _FileLines As String()
        Private _FileLinesError As Exception
        Private _FilePath As String
        Private _FileTraduitLines As String()
        Private _FileTraduitLinesError As Exception
        Private _FileTraduitPath As String
        Private _Title As String
        ''' <summary>
        ''' Defaults to the moment the VM is created, not the moment the dialog is validated.
        ''' </summary>
        Private _DateTime As DateTime = Now

        Public ReadOnly Property FileLines As String()
            Get
                ' Waits for the read thread started by the FilePath setter, polling every 5 ms. A
                ' failed read is thrown here, for Valider to report.
                While _FileLines Is Nothing
                    If _FileLinesError IsNot Nothing Then Throw _FileLinesError
                    Thread.Sleep(5)
                End While
                Return _FileLines
            End Get
        End Property

        Public Property FilePath As String
            Get
                Return _FilePath
            End Get
            Set(value As String)
                _FilePath = value
                ' Cleared before the read starts, so the getter waits for it instead of returning
                ' the previous file's lines.
                _FileLines = Nothing
                _FileLinesError = Nothing
                OnPropertyChanged("FilePath")
                ' _ThreadLoadFile is shared by both setters and keeps only the newest thread;
                ' nothing joins it, because the getters poll the fields instead.
                _ThreadLoadFile = New Thread(AddressOf Me.LoadFile)
                _ThreadLoadFile.Start()
            End Set
        End Property

        Public ReadOnly Property FileTraduitLines As String()
            Get
                ' With no second file chosen, no read was started, so this returns Nothing instead
                ' of waiting forever.
                If _FileTraduitPath = "" Then Return Nothing

                While _FileTraduitLines Is Nothing
                    If _FileTraduitLinesError IsNot Nothing Then Throw _FileTraduitLinesError
                    Thread.Sleep(5)
                End While

                Return _FileTraduitLines
            End Get
        End Property

        Public Property FileTraduitPath As String
            Get
                Return _FileTraduitPath
            End Get
            Set(value As String)
                _FileTraduitPath = value
                ' Cleared before the new read for the same reason as in FilePath.
                _FileTraduitLines = Nothing
                _FileTraduitLinesError = Nothing
                OnPropertyChanged("FileTraduitPath")
                _ThreadLoadFile = New Thread(AddressOf Me.LoadTraduitFile)
                _ThreadLoadFile.Start()
            End Set
        End Property

        Public Property Title As String
            Get
                Return _Title
            End Get
            Set(value As String)
                _Title = value
            End Set
        End Property

        Public Property DateTime As DateTime
            Get
                Return _DateTime
            End Get
            Set(value As DateTime)
                _DateTime = value
            End Set
        End Property

        ''' <summary>
        ''' The command parameter picks the target. For example, parameter 0 sets FilePath, while 1
        ''' gives CInt 1 and sets FileTraduitPath.
        ''' </summary>
        Public Property ParcourirCommand As New RelayCommand(AddressOf Parcourir)

        Private Sub Parcourir(obj As Object)
            Dim ofd As New OpenFileDialog
            Dim res = ofd.ShowDialog
            ' ShowDialog returns a nullable Boolean; on cancel it is False, so no path changes and
            ' no read starts.
            If res = False Then Exit Sub

            ' CInt of a missing (Nothing) parameter gives 0, so it selects the source file.
            If CInt(obj) = 0 Then
                FilePath = ofd.FileName
            Else
                FileTraduitPath = ofd.FileName
            End If
        End Sub

        Private Sub LoadFile()
            ' A read that ends after a newer path was chosen leaves that path's result alone.
            Dim path = FilePath
            Try
                Dim lines = IO.File.ReadAllLines(path)
                If path = FilePath Then _FileLines = lines
            Catch ex As Exception
                If path = FilePath Then _FileLinesError = ex
            End Try
        End Sub

        Private Sub LoadTraduitFile()
            ' Uses the same stale-path check as LoadFile.
            Dim path = FileTraduitPath
            Try
                Dim lines = IO.File.ReadAllLines(path)
                If path = FileTraduitPath Then _FileTraduitLines = lines
            Catch ex As Exception
                If path = FileTraduitPath Then _FileTraduitLinesError = ex
            End Try
        End Sub

    End Class

#End Region

End Class
