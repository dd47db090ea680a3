Imports Parts_Of_Speech

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives the real main form as the program starts it: New frmMain, Show, then pumps messages
' until the labels show the result of the parse.
Public Class FrmMainTests

    Private Const Poem As String = "Roses are red. Violets are blue. All my base. Are belong to you."

    Private Shared Function Pump(ByVal done As Func(Of Boolean)) As Boolean
        Dim limit As DateTime = DateTime.Now.AddSeconds(10)
        Do
            Application.DoEvents()
            If done() Then Return True
            Threading.Thread.Sleep(10)
        Loop While DateTime.Now < limit
        Return done()
    End Function

    Private Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    Private Shared Function Status(ByVal form As Form) As String
        Return Find(Of Control)(form, "lblRealTimeParsing").Text
    End Function

    Private Shared Function StartForm() As frmMain
        Dim form As New frmMain
        form.Show()
        Pump(Function() Status(form).Length > 0)
        Return form
    End Function

    ' Types over a span of the editor the way a user does: select it and replace the selection,
    ' so the reparse starts from whatever colours the old span left behind.
    Private Shared Sub Replace(ByVal form As Form, ByVal what As String, ByVal repl As String)
        Dim ed = Find(Of RichTextBox)(form, "txtEditor")
        ed.Select(ed.Text.IndexOf(what, StringComparison.Ordinal), what.Length)
        ed.SelectedText = repl
        Application.DoEvents()
    End Sub

    ' Text colour of the n-th (0-based) occurrence of the word, "mixed" if its characters differ.
    ' Read from the Rtf: Mono's SelectionColor gives a span's first colour and misreads the
    ' last character. Only the fore colour: Mono's RichTextBox keeps no per-character background
    ' (its SelectionBackColor setter only stores the value), so the light gray can't be checked.
    Private Shared Function Fore(ByVal form As Form, ByVal word As String, Optional ByVal n As Integer = 0) As String
        Dim rtf As String = Find(Of RichTextBox)(form, "txtEditor").Rtf
        Dim table As New List(Of String)
        For Each entry In Regex.Match(rtf, "\\colortbl\s*([^}]*)").Groups(1).Value.Split(";"c)
            Dim m = Regex.Match(entry, "\\red(\d+)\\green(\d+)\\blue(\d+)")
            table.Add(If(m.Success, Color.FromArgb(CInt(m.Groups(1).Value), CInt(m.Groups(2).Value), CInt(m.Groups(3).Value)).ToArgb.ToString("x8"), Plain))
        Next
        ' Walk the body (depth 1; header groups are deeper), one colour per character.
        Dim text As New Text.StringBuilder, cols As New List(Of String), depth As Integer, cf As Integer
        For Each t As Match In Regex.Matches(rtf, "\\([a-z]+)(-?\d+)? ?|\\[^a-z]|[{}\r\n]|.")
            If t.Value = "{" Then depth += 1 : Continue For
            If t.Value = "}" Then depth -= 1 : Continue For
            If depth <> 1 OrElse t.Value = vbCr OrElse t.Value = vbLf Then Continue For
            Dim ch As String = If(t.Value.StartsWith("\"), If(t.Groups(1).Value = "par", vbLf, Nothing), t.Value)
            If t.Groups(1).Value = "cf" Then cf = CInt(t.Groups(2).Value)
            If ch Is Nothing Then Continue For
            text.Append(ch) : cols.Add(table(cf))
        Next
        Dim at As Integer = -1
        For i As Integer = 0 To n
            at = text.ToString.IndexOf(word, at + 1, StringComparison.Ordinal)
        Next
        Dim span = cols.GetRange(at, word.Length).Distinct.ToList
        Return If(span.Count = 1, span(0), "mixed")
    End Function

    Private Const Plain As String = "ff000000"
    Private Const Verb As String = "ff8b0000"
    Private Const Pronoun As String = "ff006400"

    <Fact>
    Public Sub StartShowsPoemGrammarAndSuccess()
        Using form = StartForm()
            Assert.Equal(Poem, Find(Of RichTextBox)(form, "txtEditor").Text)
            Assert.Contains("punctuated_word", Find(Of RichTextBox)(form, "txtEBNFDefinition").Text)
            Assert.StartsWith("Parsing Successful in: ", Status(form))
        End Using
    End Sub

    <Fact>
    Public Sub StartColoursVerbsPronounsAndPunctuation()
        Using form = StartForm()
            Assert.Equal(Verb, Fore(form, "are"))
            Assert.Equal(Verb, Fore(form, "Are"))
            Assert.Equal(Pronoun, Fore(form, "my"))
            Assert.Equal(Pronoun, Fore(form, "you"))
            Assert.Equal(Plain, Fore(form, ".", 3))
            Assert.Equal(Plain, Fore(form, "Roses"))
            Assert.Equal(Plain, Fore(form, "red."))
            Assert.Equal(Plain, Fore(form, "belong to"))
        End Using
    End Sub

    <Fact>
    Public Sub LineWithoutPunctuationShowsError()
        Using form = StartForm()
            Replace(form, "you.", "you")
            Assert.True(Pump(Function() Status(form).StartsWith("Error: ")), Status(form))
        End Using
    End Sub

    <Fact>
    Public Sub CaretLabelFollowsCaret()
        Using form = StartForm()
            Dim ed = Find(Of RichTextBox)(form, "txtEditor")
            ed.Text = "Roses are red." & vbLf & "Violets are blue."
            ed.Select(ed.Text.IndexOf("are blue", StringComparison.Ordinal), 0)
            Assert.True(Pump(Function() Find(Of Control)(form, "lblCursorPosition").Text = "Line 2, Column 9"),
                        Find(Of Control)(form, "lblCursorPosition").Text)
        End Using
    End Sub

    ' ProcessTokens: a word with and without trailing punctuation, turning coloured and plain
    ' after an edit, and text no terminal matches turning red.
    <Fact>
    Public Sub ProcessTokensRecoloursEditedWords()
        Using form = StartForm()
            Replace(form, "Roses", "They")
            Replace(form, "red.", "his.")
            Replace(form, "are", "art")
            Replace(form, "you.", "yon.")
            Assert.True(Pump(Function() Status(form).StartsWith("Parsing Successful")), Status(form))
            Assert.Equal(Pronoun, Fore(form, "They"))
            Assert.Equal(Pronoun, Fore(form, "his"))
            Assert.Equal(Plain, Fore(form, ".", 0))
            Assert.Equal(Plain, Fore(form, "art"))
            Assert.Equal(Plain, Fore(form, "yon."))
            Replace(form, "All", "A11")
            Assert.True(Pump(Function() Status(form).StartsWith("Error: ")), Status(form))
            Assert.Equal("ffff0000", Fore(form, "11"))
        End Using
    End Sub

    ' Types into the editor as the keyboard does, one WM_CHAR each (ChrW(8) is Backspace, vbCr
    ' is Return).
    Private Shared Sub Press(ByVal form As Form, ByVal keys As String)
        Dim ed = Find(Of RichTextBox)(form, "txtEditor")
        For Each c In keys
            ed.WindowTarget.OnMessage(Message.Create(ed.Handle, &H102, New IntPtr(AscW(c)), IntPtr.Zero))
            Application.DoEvents()
        Next
    End Sub

    ' The mark of a new last line and of the line before stays plain, and a word that loses its
    ' first letter at the end of the text turns plain.
    <Fact>
    Public Sub TypingAtTheEndRecoloursTheLastWordAndKeepsMarksPlain()
        Using form = StartForm()
            Dim ed = Find(Of RichTextBox)(form, "txtEditor")
            ed.Select(ed.TextLength, 0)
            Press(form, vbCr & "It was me.")
            Assert.Equal(Pronoun, Fore(form, "me"))
            Assert.Equal(Plain, Fore(form, ".", 3))
            Assert.Equal(Plain, Fore(form, ".", 4))
            Press(form, ChrW(8))
            ed.Select(ed.TextLength - 1, 0)
            Press(form, ChrW(8))
            Assert.EndsWith("It was e", ed.Text)
            Assert.Equal(Plain, Fore(form, " e"))
        End Using
    End Sub

    <Fact>
    Public Sub DeletingTypedWordLeavesAnEmptyEditor()
        Using form = StartForm()
            Find(Of RichTextBox)(form, "txtEditor").Text = ""
            Press(form, "me" & ChrW(8) & ChrW(8))
            Assert.Equal("", Find(Of RichTextBox)(form, "txtEditor").Text)
        End Using
    End Sub
End Class
