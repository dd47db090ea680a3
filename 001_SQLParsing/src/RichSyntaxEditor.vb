' Syntax-highlights a RichTextBox by parsing its whole text with an EBNF grammar on every text
' change and colouring each token from the parse tree. ImportGrammar must load the grammar before
' parsing gives useful tokens. While colouring, the isPainted flag suppresses WM_PAINT and
' selection handling, and it is cleared and set again around the work in OnTextChanged. Results go
' out through two string events: one with a parse time or the first error, and one with the
' caret's line and column.
Imports Infragistics.SyntaxParsing
Imports System.Windows.Forms

Public Class RichSyntaxEditor
    Inherits RichTextBox

    Dim grammar As New Grammar
    Private Const WM_PAINT As Integer = 15

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Keys must be lowercase, because ProcessTokens lowercases each terminal symbol value before
    ''' looking it up.
    ''' </summary>
    Private _ColorizedTerminalSymbolTokens As New Dictionary(Of String, Color)
    Property ColorizedTerminalSymbolTokens() As Dictionary(Of String, Color)
        Get
            Return _ColorizedTerminalSymbolTokens
        End Get
        Set(ByVal value As Dictionary(Of String, Color))
            _ColorizedTerminalSymbolTokens = value
        End Set
    End Property

    Private _isPainted As Boolean = True
    ''' <summary>
    ''' Setting it to True invalidates the control, so the paints swallowed while it was False are
    ''' made up in one repaint.
    ''' </summary>
    Property isPainted() As Boolean
        Set(ByVal paint As Boolean)
            _isPainted = paint
            If paint = True Then
                Me.Invalidate()
            End If
        End Set
        Get
            Return _isPainted
        End Get
    End Property

    Public Event ParseComplete(ByVal output As String)
    Public Event CursorPositionChanged As CursorPositionChangedEventHandler


    Public Sub ImportGrammar(ByVal GrammarDefinition As String)
        Dim result = grammar.Import(GrammarDefinition, GrammarDefinitionFormat.EBNF)

        If result.Errors.Count > 0 Then
            MessageBox.Show(My.Resources.ErrorImportMessage, My.Resources.ErrorImportTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub
    ''' <summary>
    ''' Runs the full parse-and-colour pass without any edit by calling OnTextChanged directly.
    ''' </summary>
    Public Sub ParseEditor()
        OnTextChanged(New EventArgs)
    End Sub
    ''' <summary>
    ''' Colours by selecting each token's range and setting SelectionColor, which moves the caret;
    ''' the caller saves and restores it. Error tokens are red.
    ''' </summary>
    Private Sub ProcessTokens(ByVal tokens As IEnumerable(Of ParseTreeTokenBase))
        For Each token In tokens
            If TypeOf token Is ErrorToken Then
                Me.Select(token.CharacterPosition, token.Length)
                Me.SelectionColor = System.Drawing.Color.Red
            Else
                ' Tokens with no terminal symbol or no dictionary entry become black.
                If token.TerminalSymbol Is Nothing OrElse Not Me.ColorizedTerminalSymbolTokens.ContainsKey(token.TerminalSymbol.Value.ToLower) Then
                    Me.Select(token.CharacterPosition, token.Length)
                    Me.SelectionColor = System.Drawing.Color.Black
                Else
                    If Not Me.ColorizedTerminalSymbolTokens.ContainsKey(token.TerminalSymbol.Value.ToLower) Then
                        Me.Select(token.CharacterPosition, token.Length)
                        Me.SelectionColor = System.Drawing.Color.Black
                    Else
                        Me.Select(token.CharacterPosition, token.Length)
                        Me.SelectionColor = Me.ColorizedTerminalSymbolTokens(token.TerminalSymbol.Value.ToLower)
                    End If
                End If
            End If
        Next
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Only WM_PAINT is held back; every other message goes through, so input and text changes
        ' still work while painting is off.
        If m.Msg = WM_PAINT AndAlso isPainted Then
            MyBase.WndProc(m)
        ElseIf m.Msg <> WM_PAINT Then
            MyBase.WndProc(m)
        Else
            m.Result = IntPtr.Zero
        End If
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        MyBase.OnTextChanged(e)

        Dim PosBefore As Integer = Me.SelectionStart

        RaiseEvent CursorPositionChanged(String.Format(My.Resources.CursorPosition, (1 + Me.GetLineFromCharIndex(PosBefore)), _
                                                      PosBefore - Me.GetFirstCharIndexFromLine(GetLineFromCharIndex(PosBefore)) + 1))
        ' Nothing To Parse so we just return
        If Me.Text.Length = 0 Then
            ' An empty text returns before painting is switched off, so no repaint is pending.
            Exit Sub
        Else
            isPainted = False
        End If
        Dim tree = grammar.Parse(Me.Text)

        If Not tree.Nodes Is Nothing AndAlso tree.Errors.Count = 0 Then
            ' The reported time covers only the colouring, not grammar.Parse.
            Dim startTime As DateTime = Now
            ProcessTokens(tree.Tokens)

            Dim endTime As DateTime = Now
            Dim diff As TimeSpan = (endTime - startTime)
            RaiseEvent ParseComplete(String.Format(My.Resources.ParsingSuccess, diff))
            OnSelectionChanged(New EventArgs)
        Else
            ' Tokens are still coloured when the parse fails, so error tokens show red.
            ProcessTokens(tree.Tokens)

            ' report the first error - show it in the GUI event you might show all errors
            RaiseEvent ParseComplete(String.Format(My.Resources.ParsingError, tree.Errors(0)))
        End If
        ' A zero-length selection at the saved index puts the caret back where the user left it.
        Me.Select(PosBefore, 0)
        isPainted = True
    End Sub

    Protected Overrides Sub OnSelectionChanged(ByVal e As System.EventArgs)
        ' Skipped while colouring, so each token Select does not raise a cursor event.
        If Not isPainted Then Exit Sub
        Dim PosBefore As Integer = Me.SelectionStart
        RaiseEvent CursorPositionChanged(String.Format(My.Resources.CursorPosition, (1 + Me.GetLineFromCharIndex(PosBefore)), _
                                    PosBefore - Me.GetFirstCharIndexFromLine(GetLineFromCharIndex(PosBefore)) + 1))
    End Sub

    Public Delegate Sub CursorPositionChangedEventHandler(ByVal output As String)
End Class
