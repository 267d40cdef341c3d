' Stands in for NHunspellExtender.NHunspellTextBoxExtender (NHunspell's spell check for WinForms text boxes):
' the members the mail compose form uses. Words are checked by WeCantSpell.Hunspell against dictionary/en_US.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports WeCantSpell.Hunspell

Namespace NHunspellExtender
    ''' <summary>
    ''' Checks the text of the boxes it is enabled for, when enabled and, with SpellAsYouType, on every change (else
    ''' when the box is left).
    ''' The misspelt words are shown as the box's tool tip.
    ''' </summary>
    Public Class NHunspellTextBoxExtender
        Inherits Component
        Implements ISupportInitialize

        Private Shared _words As WordList
        Private ReadOnly _misspelt As New Dictionary(Of TextBoxBase, List(Of String))
        Private ReadOnly _tip As New ToolTip

        Public Property MaintainUserChoice As Boolean
        Public Property ShortcutKey As Shortcut
        Public Property SpellAsYouType As Boolean

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary> Loads the dictionary (the only one shipped is en_US, whatever the input language). </summary>
        Public Sub ChangeSpellCheckLanguage()
            Dim folder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dictionary")
            _words = WordList.CreateFromFiles(IO.Path.Combine(folder, "en_US.dic"), IO.Path.Combine(folder, "en_US.aff"))
        End Sub

        Public Sub SetSpellCheckEnabled(ByVal box As TextBoxBase, ByVal enabled As Boolean)
            If enabled Then EnableTextBoxBase({box}) Else DisableTextBoxBase(box)
        End Sub

        Public Sub EnableTextBoxBase(ByVal boxes As TextBoxBase())
            For Each box In boxes
                If Not _misspelt.ContainsKey(box) Then AddHandler box.TextChanged, AddressOf Box_TextChanged : AddHandler box.Leave, AddressOf Box_Leave
                Check(box)
            Next
        End Sub

        Public Sub DisableTextBoxBase(ByVal box As TextBoxBase)
            RemoveHandler box.TextChanged, AddressOf Box_TextChanged
            RemoveHandler box.Leave, AddressOf Box_Leave
            _misspelt.Remove(box)
            _tip.SetToolTip(box, "")
        End Sub

        ''' <summary> The misspelt words of an enabled box as last checked (Nothing when not enabled). </summary>
        Public Function GetMisspelledWords(ByVal box As TextBoxBase) As List(Of String)
            Dim words As List(Of String) = Nothing
            _misspelt.TryGetValue(box, words)
            Return words
        End Function

        Private Sub Box_TextChanged(sender As Object, e As EventArgs)
            If SpellAsYouType Then Check(CType(sender, TextBoxBase))
        End Sub

        Private Sub Box_Leave(sender As Object, e As EventArgs)
            If Not SpellAsYouType Then Check(CType(sender, TextBoxBase))
        End Sub

        Private Sub Check(ByVal box As TextBoxBase)
            If _words Is Nothing Then ChangeSpellCheckLanguage()
            Dim found As New List(Of String)
            For Each m As Match In Regex.Matches(box.Text, "[\p{L}']+")
                Dim word As String = m.Value.Trim("'"c)
                If word.Length > 0 AndAlso Not _words.Check(word) AndAlso Not found.Contains(word) Then found.Add(word)
            Next
            _misspelt(box) = found
            _tip.SetToolTip(box, String.Join(", ", found))
        End Sub
    End Class
End Namespace
