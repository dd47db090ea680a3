Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports Infragistics.SyntaxParsing

''' <summary>
''' A RichTextBox that reparses its whole text on every change and recolors tokens by selecting
''' them, with painting held off while it does so.
''' </summary>
Public Class RichSyntaxEditor
    Inherits System.Windows.Forms.RichTextBox

    Dim grammar As New Infragistics.SyntaxParsing.Grammar
    Private Const WM_PAINT As Integer = &HF

    ' This is a dictionary that will hold the items that we wish to colorize, it also stores the color that we wish to assign as the value of the dictionary entry.
    Private _ColorizedTerminalSymbolTokens As New Dictionary(Of String, Color)
    Public Property ColorizedTerminalSymbolTokens() As Dictionary(Of String, Color)
        Get
            Return _ColorizedTerminalSymbolTokens
        End Get
        Set(ByVal value As Dictionary(Of String, Color))
            _ColorizedTerminalSymbolTokens = value
        End Set
    End Property

    ' This is the value that specifies if we need to paint the contol or not.
    Private _isPainted As Boolean = True
    Public Property isPainted() As Boolean
        Get
            Return _isPainted
        End Get
        Set(ByVal value As Boolean)
            ' Setting False only stops painting; setting True invalidates so the skipped repaints
            ' happen once.
            _isPainted = value

            If value Then
                ' if we are set to paint the control we invalidate it so it is redrawn.
                Invalidate()
            End If
        End Set
    End Property

    Public Delegate Sub CursorPositionChangedEventHandler(ByVal output As String)

    ' this is an event raised when the analysis of the code is done, it will pass the result set for the client to process as needed.
    Public Event ParseComplete(ByVal output As String)
    Public Event CursorPositionChanged As CursorPositionChangedEventHandler

    ' we import the grammar from text.
    Public Sub ImportGrammar(ByVal GrammarDefinition As String)
        Dim Result As Infragistics.SyntaxParsing.Importing.ImportResult = grammar.Import(GrammarDefinition, Infragistics.SyntaxParsing.GrammarDefinitionFormat.Ebnf)
        If Result.Errors.Count > 0 Then
            MessageBox.Show(My.Resources.ErrorImportMessage, My.Resources.ErrorImportTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Public Sub ParseEditor()
        ' Forces a full reparse of the current text without changing it.
        OnTextChanged(New EventArgs)
    End Sub

    ' this method colorizes the terminal symbol tokens that we send by instructing the text box to select the terminal token that we wish to colour and then setting its colour.
    ' in this function I am colorizing the terminal symbol but I am also colorizing implied terminal symbols (symbols that have no rule, we acomplish this in the 3rd if statement 
    ' in the ElseIf portion). 
    Private Sub ProcessTokens(ByVal tokens As System.Collections.Generic.IEnumerable(Of ParseTreeTokenBase))

        For Each t In tokens

            If TypeOf t Is ErrorToken Then
                Me.Select(t.CharacterPosition, t.Length)
                Me.SelectionColor = Color.Red
            ElseIf t.TerminalSymbol Is Nothing AndAlso Not ColorizedTerminalSymbolTokens.ContainsKey(t.Text.ToLower) Then
                Me.Select(t.CharacterPosition, t.Length)
                Me.SelectionColor = Color.Black
                Me.SelectionBackColor = Color.White
            ElseIf t.TerminalSymbol IsNot Nothing AndAlso Not ColorizedTerminalSymbolTokens.ContainsKey(t.Text.ToLower) Then

                ' If the token holds any punctuation, its last character is taken as the mark. For
                ' "are." (length 4), the key "are" gets its color on a gray back and the "." at
                ' offset 3 stays black on a white back.
                Dim myMatches As MatchCollection = Regex.Matches(t.Text, "\p{P}")
                If myMatches.Count >= 1 AndAlso ColorizedTerminalSymbolTokens.ContainsKey(t.Text.ToLower.Substring(0, t.Length - 1)) Then
                    Me.Select(t.CharacterPosition, t.Length - 1)
                    Me.SelectionColor = ColorizedTerminalSymbolTokens(t.Text.ToLower.Substring(0, t.Length - 1))
                    Me.SelectionBackColor = Color.LightGray
                    Me.Select(t.CharacterPosition + t.Length - 1, 1)
                    Me.SelectionColor = Color.Black
                    Me.SelectionBackColor = Color.White
                Else
                    Me.Select(t.CharacterPosition, t.Length)
                    Me.SelectionColor = Color.Black
                    Me.SelectionBackColor = Color.White
                End If
            Else
                ' Reached only when the lowercased text is a key, so the lookup cannot fail.
                Me.Select(t.CharacterPosition, t.Length)
                Me.SelectionColor = ColorizedTerminalSymbolTokens(t.Text.ToLower)
                Me.SelectionBackColor = Color.LightGray
            End If
        Next
    End Sub

    ' here I am overriding the procedure that handle the windows message so I can intercept paint messages before they are passed to the control.
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' While isPainted is False, WM_PAINT is swallowed so the selection moves and color changes
        ' in ProcessTokens do not redraw one by one.
        If m.Msg = WM_PAINT Then

            ' the WM_PAINT messages are now passed to the control, but I am looking at the value of the property to see if I should paitn the control or not. If the property value is true than yes I paint
            ' the control the normal way. However if the property is false I have instructed the control to leave the message and do nothing.
            If isPainted Then
                MyBase.WndProc(m)
            Else
                m.Result = IntPtr.Zero
            End If
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        MyBase.OnTextChanged(e)
        Dim SelStart As Integer = Me.SelectionStart

        ' for every change we must reparse and reset the text box parameters.
        RaiseEvent CursorPositionChanged(String.Format(My.Resources.CursorPosition, Me.GetLineFromCharIndex(SelStart) + 1, SelStart - Me.GetFirstCharIndexFromLine(Me.GetLineFromCharIndex(SelStart)) + 1))
        ' Empty text leaves before painting is turned off, so isPainted never stays False, and the
        ' parse label keeps its last message.
        If Me.Text.Length = 0 Then Exit Sub

        isPainted = False
        Dim tree As ParseTree = grammar.Parse(Text)
        If Not tree.Nodes Is Nothing AndAlso tree.Errors.Count = 0 Then
            ' The measured span covers only ProcessTokens; grammar.Parse has already run.
            Dim start As DateTime = DateTime.Now
            ProcessTokens(tree.Tokens)
            Dim stop_time As DateTime = DateTime.Now
            Dim ts As System.TimeSpan = stop_time.Subtract(start)
            RaiseEvent ParseComplete(String.Format(My.Resources.ParsingSuccess, ts))
            OnSelectionChanged(New EventArgs)
        Else
            ProcessTokens(tree.Tokens)
            RaiseEvent ParseComplete(String.Format(My.Resources.ParsingError, tree.Errors(0)))
        End If
        ' Collapses the selection back to the caret.
        Me.Select(SelStart, 0)
        isPainted = True
    End Sub

    ' We override the method that is called when the cursor changes, we want to display the location of the cursor in lines and columns.
    Protected Overrides Sub OnSelectionChanged(ByVal e As System.EventArgs)
        ' Selection changes caused during a reparse are ignored.
        If Not isPainted Then Exit Sub

        Dim SelStart As Integer = Me.SelectionStart
        RaiseEvent CursorPositionChanged(String.Format(My.Resources.CursorPosition, Me.GetLineFromCharIndex(SelStart) + 1, SelStart - Me.GetFirstCharIndexFromLine(Me.GetLineFromCharIndex(SelStart)) + 1))
    End Sub

End Class
