' Sets up the SQL editor when the form loads. It subscribes two labels to the editor's events,
' gives SQL keywords a blue colour, shows the EBNF grammar text, imports that grammar and runs a
' first parse.
Imports Infragistics.SyntaxParsing

Public Class frmMain

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Handlers are attached first so the initial parse below already updates both labels.
        AddHandler txtEditor.CursorPositionChanged, AddressOf txtEditor_CursorPositionChanged
        AddHandler txtEditor.ParseComplete, AddressOf txtEditor_ParseComplete

        ' Lowercase keys match the lowercased lookup in ProcessTokens, and every SQL keyword
        ' listed here is coloured blue.
        Me.txtEditor.ColorizedTerminalSymbolTokens.Add("select", Color.Blue)
        Me.txtEditor.ColorizedTerminalSymbolTokens.Add("from", Color.Blue)
        Me.txtEditor.ColorizedTerminalSymbolTokens.Add("where", Color.Blue)
        Me.txtEditor.ColorizedTerminalSymbolTokens.Add("limit", Color.Blue)
        Me.txtEditor.ColorizedTerminalSymbolTokens.Add("or", Color.Blue)
        Me.txtEditor.ColorizedTerminalSymbolTokens.Add("and", Color.Blue)


        Me.txtEBNFDefinition.Text = My.Resources.SQL_EBNF

        Me.txtEditor.ImportGrammar(My.Resources.SQL_EBNF)

        ' Runs last so the keyword colours and the grammar are already in place when the existing
        ' text is coloured.
        Me.txtEditor.ParseEditor()

    End Sub

    Private Sub txtEditor_ParseComplete(ByVal output As String)
        Me.lblRealTimeParsing.Text = output
    End Sub

    Private Sub txtEditor_CursorPositionChanged(ByVal output As String)
        Me.lblCursorPosition.Text = output
    End Sub

End Class
