' A WPF window for stepping through the lines of a File one at a time and entering a translation
' for each. Two WebBrowser tabs load online translator pages. Each time the current position
' changes, the view-model writes the source text into each page's input element and starts a
' background thread that reads up to six non-empty translations for the same header from the
' database, which then appear as tabs through the dispatcher. Buttons copy either the selected
' page's result or a selected stored translation into the current line.
Imports System.Data.SqlServerCe
Imports mshtml
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class WindowTrad

    Private _vm As WindowTradVM
    Private _file As File

    ''' <summary>
    ''' Per-site settings: the element ids that SetTexteToTradWB writes to and ButtonFromWB_Click
    ''' reads from. Each instance creates its own WebBrowser when it is constructed.
    ''' </summary>
    Private Class OngletTradInfos
        Public Property Header As String
        Public Property Url As String
        Public Property IdSource As String
        Public Property IdTraduit As String
        Public Property Wb As New Controls.WebBrowser
        Public Property Tab As Controls.TabItem
    End Class

    ''' <summary>
    ''' List order gives the tab order, and ButtonFromWB_Click looks up the entry whose tab is
    ''' selected.
    ''' </summary>
    Private _OngletsTrads As List(Of OngletTradInfos) = New List(Of OngletTradInfos)

    ''' <summary>
    ''' Only the most recent search thread is kept. SearchSame replaces it on every line change, and
    ''' SearchSameAsync reads _SearchSameHeader when it runs.
    ''' </summary>
    Private _ThSearchSame As Thread
    Private _SearchSameCancel As Boolean
    Private _SearchSameHeader As String
    Private _SearchSameTexte As String

    Public Sub New(file As File)

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        _file = file

        ' IdSource and IdTraduit must match element ids in the loaded pages. Where an id is
        ' absent, SetTexteToTradWB skips that tab, and ButtonFromWB_Click fails inside its Try.
        _OngletsTrads.Add(New OngletTradInfos With {.Header = "Google", .Url = "http://translate.google.com/#en/fr/", .IdSource = "source", .IdTraduit = "result_box"})
        _OngletsTrads.Add(New OngletTradInfos With {.Header = "Bing", .Url = "http://www.bing.com/translator/", .IdSource = "InputText", .IdTraduit = "TranslationOutput"})
        For Each oti In _OngletsTrads
            Dim tab = New TabItem
            tab.Header = oti.Header
            tab.Content = oti.Wb
            oti.Tab = tab
            oti.Wb.Navigate(oti.Url)
            TabWbs.Items.Add(tab)
        Next

        ' The view-model is built after the tabs exist because its constructor sets CurrentPos,
        ' which calls SetTexteToTradWB and SearchSame on this window straight away. Navigation is
        ' asynchronous, so pages still loading are skipped.
        _vm = New WindowTradVM(file, Me)
        Me.DataContext = _vm

    End Sub

    ''' <summary>
    ''' Refreshes the File's percentage so it counts the translations entered in this window.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As EventArgs)
        _file.RefreshPct()
        MyBase.OnClosed(e)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If Keyboard.Modifiers = ModifierKeys.Alt Then
            ' With Alt held, WPF reports the key as Key.System and the arrow in SystemKey. Any other
            ' Alt key returns here and never reaches the base handler.
            If e.SystemKey = Key.Left Then
                _vm.PreviousCommand.Execute(Nothing)
                e.Handled = True
                Exit Sub
            End If
            If e.Key = Key.System Then Exit Sub
        End If
        MyBase.OnKeyDown(e)
    End Sub

    ''' <summary>
    ''' Reaches the page through the MSHTML DOM. Any exception is traced and reported once with a
    ''' message box.
    ''' </summary>
    Public Sub SetTexteToTradWB(texte As String)

        Try
            For Each oti In _OngletsTrads

                ' A tab whose page has not loaded a document or its source box yet is skipped.
                If oti.Wb.Document Is Nothing Then Continue For
                If DirectCast(oti.Wb.Document, HTMLDocumentClass).getElementById(oti.IdSource) Is Nothing Then
                    Continue For
                End If

                DirectCast(oti.Wb.Document, HTMLDocumentClass).getElementById(oti.IdSource).innerText = texte

            Next

        Catch ex As Exception
            GestionErreur.Trace(ex)
            MsgBox("Erreur  lancement trad sites")
        End Try

    End Sub

    ''' <summary>
    ''' Clears TabSame at once so results for the previous line disappear. If an older search thread
    ''' is still alive, it gets 50 ms and is then aborted before a fresh thread starts.
    ''' </summary>
    Public Sub SearchSame(header As String, texte As String)
        Try

            TabSame.Items.Clear()

            _SearchSameCancel = False
            ' These fields are written before any thread starts, so the new thread sees the
            ' current line's values.
            _SearchSameHeader = header
            _SearchSameTexte = texte

            If (_ThSearchSame Is Nothing OrElse Not _ThSearchSame.IsAlive) Then
                _ThSearchSame = New Thread(AddressOf SearchSameAsync)
                _ThSearchSame.IsBackground = True
                _ThSearchSame.Start()
            Else
                _SearchSameCancel = True
                _ThSearchSame.Join(50)
                _ThSearchSame.Abort()

                _ThSearchSame = New Thread(AddressOf SearchSameAsync)
                _ThSearchSame.IsBackground = True
                _ThSearchSame.Start()
            End If

        Catch ex As Exception
            GestionErreur.Trace(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on a background thread. The abort raised by SearchSame is caught and ignored.
    ''' </summary>
    Private Sub SearchSameAsync()

        Try

            Dim results = New List(Of String)

            Using db = New DbData
                ' NOT LIKE '' drops empty strings, and by SQL semantics it also drops NULL rows.
                db.CommandText = "SELECT texteTraduit FROM FileContent WHERE header = @header AND texteTraduit NOT LIKE ''"
                db.Parameters.Add("@header", _SearchSameHeader)

                Using resultats = db.ExecuteReader
                    Dim nStop = 0
                    While resultats.Read

                        ' The check comes before the add, so at most six texts are kept. After six
                        ' reads nStop is 6, and the seventh row stops the loop without being
                        ' added.
                        If nStop = 6 Then
                            Exit While
                        Else
                            nStop += 1
                        End If

                        results.Add(resultats(0).ToString())
                    End While

                End Using
            End Using

            ' TabSame can only be touched on the UI thread, so the list is handed over through the
            ' Dispatcher. Invoke blocks this thread until EndSearchSameAsync finishes.
            Me.Dispatcher.Invoke(DirectCast(AddressOf EndSearchSameAsync, Action(Of List(Of String))), results)

        Catch exAbort As ThreadAbortException
            ' rien
        Catch ex As Exception
            GestionErreur.Trace(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one tab per stored translation, with a blank header and the text kept in Tag for
    ''' ButtonSame_Click. The first tab is selected.
    ''' </summary>
    Private Sub EndSearchSameAsync(results As List(Of String))
        Try

            TabSame.Items.Clear()

            If results.Count = 0 Then
                Exit Sub
            End If

            For Each res In results

                Dim tab = New TabItem()
                tab.Tag = res
                tab.Header = "    "
                tab.Content = New Label() With {.Content = res}

                TabSame.Items.Add(tab)

            Next

            TabSame.SelectedItem = TabSame.Items(0)

        Catch ex As Exception
            GestionErreur.Trace(ex)
        End Try

    End Sub

    Private Sub ButtonFermer_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub ButtonFromWB_Click(sender As Object, e As RoutedEventArgs)
        Try

            ' If no translator tab is selected, First throws and the exception is only traced.
            Dim oti = _OngletsTrads.Where(Function(otiI) otiI.Tab.IsSelected).First()
            Dim doc = DirectCast(DirectCast(oti.Tab.Content, Controls.WebBrowser).Document, HTMLDocumentClass)

            Dim txtTrad = doc.getElementById(oti.IdTraduit)

            _vm.TexteTraduit = txtTrad.innerText

        Catch ex As Exception
            GestionErreur.Trace(ex)
        End Try
    End Sub

    Private Sub ButtonSame_Click(sender As Object, e As RoutedEventArgs)
        Try

            ' Tag holds the full stored text. With nothing selected, SelectedItem is Nothing and
            ' the exception is traced.
            _vm.TexteTraduit = DirectCast(Me.TabSame.SelectedItem, Controls.TabItem).Tag.ToString()

        Catch ex As Exception
            GestionErreur.Trace(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Positions are 1-based, and every line accessor indexes Lignes at CurrentPos - 1.
    ''' </summary>
    Public Class WindowTradVM
        Inherits ObservableObject

        Private _File As File
        Private _windowTrad As WindowTrad
        Public Sub New(file As File, windowTrad As WindowTrad)
            _File = file
            _windowTrad = windowTrad
            ' Assigning the value to itself runs the setter with 1. This raises all change
            ' notifications and starts the web and database lookups for the first line. When
            ' Lignes is empty, NbLignes is 0 and the setter ignores the value.
            Me.CurrentPos = Me.CurrentPos ' pour rafraichir les listes?
        End Sub

        Public Property Title As String
            Get
                Return _File.Title
            End Get
            Set(value As String)
                Try
                    _File.Title = value
                    OnPropertyChanged("Title")
                Catch ex As Exception
                    GestionErreur.Trace(ex)
                    MsgBox("Erreur Modification titre")
                End Try
            End Set
        End Property

        Public ReadOnly Property Pct As String
            Get
                Return _File.Pct
            End Get
        End Property

        ''' <summary>
        ''' Valid range is 1 to NbLignes. With 10 lines, assigning 0 or 11 leaves the position
        ''' unchanged and raises nothing.
        ''' </summary>
        Private _DoNotUseCurrentPos As Integer = 1
        Private Property CurrentPos As Integer
            Get
                Return _DoNotUseCurrentPos
            End Get
            Set(value As Integer)
                If value < 1 OrElse value > Me.NbLignes Then
                    ' NOP
                Else
                    _DoNotUseCurrentPos = value
                    OnPropertyChanged("CurrentPos")
                    OnPropertyChanged("CurrentPosString")
                    OnPropertyChanged("Pct")
                    OnPropertyChanged("Texte")
                    OnPropertyChanged("TexteTraduit")
                    OnPropertyChanged("TexteRessemblant")
                    OnPropertyChanged("Header")

                    ' Notifications go out first. Then the web suggestion is reset, the new text
                    ' is pushed to the pages, and the database search starts.
                    Me.TradGoogle = ""
                    _windowTrad.SetTexteToTradWB(Me.Texte)
                    _windowTrad.SearchSame(Me.Header, Me.Texte)
                End If
            End Set
        End Property

        Public Property CurrentPosString As String
            Get
                Return Me.CurrentPos.ToString
            End Get
            Set(value As String)
                If IsNumeric(value) Then
                    ' A numeric string such as "12" converts implicitly to Integer and then passes
                    ' through CurrentPos's range check. Non-numeric input is ignored.
                    CurrentPos = value
                Else
                    ' NOP
                End If
            End Set
        End Property

        Public ReadOnly Property NbLignes As Integer
            Get
                Return Me._File.Lignes.Count
            End Get
        End Property

        Public ReadOnly Property TexteRessemblant As String
            Get
                Return ""
            End Get
        End Property


        Private ReadOnly _PreviousCommand As New RelayCommand(AddressOf Previous)
        Public ReadOnly Property PreviousCommand As RelayCommand
            Get
                Return _PreviousCommand
            End Get
        End Property
        ''' <summary>
        ''' Stops at the first line. The setter would reject 0 in any case.
        ''' </summary>
        Private Sub Previous(param As Object)
            If CurrentPos = 1 Then Exit Sub

            Me.CurrentPos -= 1
        End Sub

        Private ReadOnly _NextCommand As New RelayCommand(AddressOf [Next])
        Public ReadOnly Property NextCommand As RelayCommand
            Get
                Return _NextCommand
            End Get
        End Property
        Private ReadOnly _NextEmptyCommand As New RelayCommand(AddressOf NextEmpty)
        Public ReadOnly Property NextEmptyCommand As RelayCommand
            Get
                Return _NextEmptyCommand
            End Get
        End Property
        ''' <summary>
        ''' Stops at the last line, matching the setter's upper bound.
        ''' </summary>
        Private Sub [Next](param As Object)
            If CurrentPos = _File.Lignes.Count Then Exit Sub

            Me.CurrentPos += 1
        End Sub
        Private Sub NextEmpty(param As Object)
            For i = Me.CurrentPos + 1 To _File.Lignes.Count
                If _File.Lignes(i - 1).TexteTraduit = "" Then
                    Me.CurrentPos = i
                    Exit Sub
                End If
            Next
        End Sub

        ''' <summary>
        ''' Header, Texte and TexteTraduit all read the line at CurrentPos - 1, so they throw when
        ''' Lignes is empty.
        ''' </summary>
        Public ReadOnly Property Header As String
            Get
                Return _File.Lignes(Me.CurrentPos - 1).Header
            End Get
        End Property

        Public ReadOnly Property Texte As String
            Get
                Return _File.Lignes(Me.CurrentPos - 1).Texte
            End Get
        End Property

        Public Property TexteTraduit As String
            Get
                Return _File.Lignes(Me.CurrentPos - 1).TexteTraduit
            End Get
            Set(value As String)
                ' Writes straight into the File's line object. Nothing is saved to the database
                ' here.
                _File.Lignes(Me.CurrentPos - 1).TexteTraduit = value
                OnPropertyChanged("TexteTraduit")
            End Set
        End Property

        Private _TradGoogle As String
        Public Property TradGoogle As String
            Get
                Return _TradGoogle
            End Get
            Set(value As String)
                _TradGoogle = value
                OnPropertyChanged("TradGoogle")
            End Set
        End Property

    End Class

End Class
