Imports Infragistics.SyntaxParsing
Imports System.Text.RegularExpressions

Public Class frmMain

    Private Sub AddTokensNamesToColorize()
        Dim Word As String
        ' Keys are lowercased because ProcessTokens looks up each token's lowercased text.
        ' Dictionary.Add throws on a key already present, so a word may appear only once across
        ' both lists.
        For Each Word In My.Resources.helping_verbs.Split(Char.Parse("|"))
            txtEditor.ColorizedTerminalSymbolTokens.Add(Word.ToLower, Color.DarkRed)
        Next

        Dim Pronoun As String
        For Each Pronoun In My.Resources.pronouns.Split(Char.Parse("|"))
            txtEditor.ColorizedTerminalSymbolTokens.Add(Pronoun.ToLower, Color.DarkGreen)
        Next
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        ' when the frame loads we add events handlers to the editor so we can handle the events and perform certain functionallity based on the events that are fired.
        AddHandler txtEditor.CursorPositionChanged, AddressOf txtEditor_CursorPositionChanged
        AddHandler txtEditor.ParseComplete, AddressOf txtEditor_ParseComplete

        ' we add the tokens to color, this way when the editor is parsed they will be highlighted accordingly.
        AddTokensNamesToColorize()

        ' lastly we must import the grammar definition, this in turn will create a parse tree so that we can parse text properly.
        txtEditor.ImportGrammar(My.Resources.PartsOfSpeech_EBNF)

        ' we assign the text grammar to the text box so it shows on screen.
        txtEBNFDefinition.Text = My.Resources.PartsOfSpeech_EBNF

        ' Setting Text parses at once through OnTextChanged, so the grammar must be imported and
        ' the handlers attached before this line.
        txtEditor.Text = My.Resources.Poem
        txtEditor.ParseEditor()

    End Sub

    ' We capture this event so we can output the result that is yields.
    Private Sub txtEditor_ParseComplete(ByVal output As String)
        lblRealTimeParsing.Text = output
    End Sub

    ' We capture this event so we can display the location of the cursor.
    Private Sub txtEditor_CursorPositionChanged(ByVal output As String)
        lblCursorPosition.Text = output
    End Sub

End Class
