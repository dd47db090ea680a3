Imports SQL_Parsing

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the real main window as the program shows it: text goes into the editor, messages are
''' pumped until the labels answer, and colours are read back through Select + SelectionColor.
''' </summary>
Public Class FrmMainTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so each test gets its own window,
    ''' and Dispose closes it afterwards.
    ''' </summary>
    Private ReadOnly form As New frmMain()
    Private ReadOnly editor As RichSyntaxEditor
    Private ReadOnly lblParse As Control
    Private ReadOnly lblCursor As Control

    Public Sub New()
        form.Show()
        editor = DirectCast(Find("txtEditor"), RichSyntaxEditor)
        lblParse = Find("lblRealTimeParsing")
        lblCursor = Find("lblCursorPosition")
        ' Tests start only after both labels are filled, meaning the first parse and the first
        ' caret update have run; reading them earlier would see empty text.
        Pump(Function() lblParse.Text <> "" AndAlso lblCursor.Text <> "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
        form.Dispose()
    End Sub

    Private Function Find(name As String) As Control
        ' Single fails when the name is missing or used twice, so a renamed control breaks the
        ' constructor rather than a later assertion.
        Return form.Controls.Find(name, True).Single()
    End Function

    ''' <summary>
    ''' Runs the message loop until the condition holds or ten seconds pass, then returns a final
    ''' check so callers can assert on a timeout.
    ''' </summary>
    Private Shared Function Pump(done As Func(Of Boolean)) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(10)
        Do
            Application.DoEvents()
            If done() Then Return True
            Threading.Thread.Sleep(10)
        Loop While DateTime.Now < deadline
        Return done()
    End Function

    ''' <summary>Puts text into the editor as typing does and waits for the parse label.</summary>
    Private Sub Type(text As String)
        ' Blanking the label first lets the wait below see a new result; otherwise it would return
        ' at once on the previous parse's text.
        lblParse.Text = ""
        editor.Text = text
        Pump(Function() lblParse.Text <> "")
    End Sub

    Private Function ColorOf(word As String) As Integer
        ' Only the first ordinal occurrence is checked, so in the valid-statement test "age" means
        ' the column in the select list, not the one after WHERE.
        editor.Select(editor.Text.IndexOf(word, StringComparison.Ordinal), word.Length)
        Return editor.SelectionColor.ToArgb()
    End Function

    Private Sub AssertColor(expected As Color, ParamArray words As String())
        For Each word In words
            ' Compares ARGB integers because Color equality also compares whether a colour is
            ' named, so Color.Blue would not equal an unnamed pure blue.
            Assert.True(expected.ToArgb() = ColorOf(word), $"'{word}' should be {expected.Name}")
        Next
    End Sub

    <Fact>
    Public Sub StartShowsGrammarAndParsesEditor()
        Dim grammarBox = DirectCast(Find("txtEBNFDefinition"), RichTextBox)
        Assert.True(grammarBox.ReadOnly)
        Assert.Contains("select = ?IgnoreCase? ""select"";", grammarBox.Text)
        Assert.Equal("Line 1, Column 1", lblCursor.Text)
        Assert.StartsWith("Parsing Successful in: ", lblParse.Text)
        AssertColor(Color.Blue, "SELECT", "LIMIT")
    End Sub

    <Fact>
    Public Sub ValidStatementParsesWithKeywordsBlue()
        Type("SELECT name, age FROM users WHERE age > 30 AND name = 'x' LIMIT 5")
        Assert.StartsWith("Parsing Successful in: ", lblParse.Text)
        AssertColor(Color.Blue, "SELECT", "FROM", "WHERE", "AND", "LIMIT")
        AssertColor(Color.Black, "name", "age", ",", "users", ">", "30", "=", "'x'", "5")
    End Sub

    <Fact>
    Public Sub MissingColumnsReportsUnexpectedTextInRed()
        Type("SELECT FROM users")
        Assert.StartsWith("Error: ", lblParse.Text)
        Assert.Contains("'FROM'", lblParse.Text, StringComparison.OrdinalIgnoreCase)
        ' "SELECT " is seven characters, so the unexpected FROM begins at column 8.
        Assert.Contains("line 1, column 8", lblParse.Text, StringComparison.OrdinalIgnoreCase)
        AssertColor(Color.Red, "FROM")
    End Sub

    <Fact>
    Public Sub CaretOnSecondLineShowsItsPosition()
        Type("SELECT *" & vbLf & "FROM users")
        editor.Select(editor.Text.IndexOf("FROM") + 2, 0)
        Assert.True(Pump(Function() lblCursor.Text = "Line 2, Column 3"), lblCursor.Text)
    End Sub

    <Fact>
    Public Sub GrammarWithoutSemicolonShowsImportWarning()
        Dim seen As String = Nothing
        ' ImportGrammar blocks while its dialog is open; this timer ticks inside that dialog's
        ' message loop, records the caption of any form other than the main one and closes it so
        ' the call returns. If no dialog opens, seen stays Nothing and the assertion fails.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot form)
                If box Is Nothing Then Return
                seen = box.Text
                box.Close()
            End Sub
        timer.Start()
        editor.ImportGrammar("query = ""select""")
        timer.Stop()
        timer.Dispose()
        Assert.Equal("Error Importing Grammar", seen)
    End Sub

    <Fact>
    Public Sub EmptyTextLeavesParseLabelAndRepaints()
        Type("SELECT * FROM users")
        ' The sentinel shows that clearing the text starts no parse that would overwrite the
        ' label.
        lblParse.Text = "unchanged"
        editor.Text = ""
        Application.DoEvents()
        Assert.Equal("unchanged", lblParse.Text)
        Assert.Equal("Line 1, Column 1", lblCursor.Text)
        Assert.True(editor.isPainted)
    End Sub

    <Fact>
    Public Sub TextNoTerminalMatchesIsRed()
        Type("SELECT name FROM users WHERE age # 3")
        Assert.StartsWith("Error: ", lblParse.Text)
        Assert.Contains("#", lblParse.Text)
        AssertColor(Color.Red, "#")
        AssertColor(Color.Blue, "SELECT")
    End Sub

    <Fact>
    Public Sub RecolouringKeepsTheCaretWhereTypingLeftIt()
        Type("SELECT * FROM users")
        editor.Select(editor.Text.Length, 0)
        lblParse.Text = ""
        ' Replacing the empty selection at the end inserts text as typing would, so recolouring
        ' has a caret to preserve.
        editor.SelectedText = " LIMIT 5"
        Pump(Function() lblParse.Text <> "")
        Assert.StartsWith("Parsing Successful in: ", lblParse.Text)
        Assert.Equal(editor.Text.Length, editor.SelectionStart)
        Assert.Equal(0, editor.SelectionLength)
        ' The 19 characters of the first statement plus the 8 of " LIMIT 5" make 27, so the caret
        ' sits at column 28.
        Assert.Equal("Line 1, Column 28", lblCursor.Text)
        AssertColor(Color.Blue, "LIMIT")
    End Sub

    ''' <summary>Types one character (ChrW(8) is Backspace) as the keyboard does, with WM_CHAR.</summary>
    Private Sub Press(c As Char)
        ' Sending the message through WindowTarget runs the control's own handlers as a real
        ' keystroke does, unlike assigning Text.
        editor.WindowTarget.OnMessage(Message.Create(editor.Handle, &H102, New IntPtr(AscW(c)), IntPtr.Zero))
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub DeletingTypedKeywordsLeavesAnEmptyEditor()
        editor.Text = ""
        ' Each keyword is typed and then erased character by character, and the editor must be
        ' empty after every round.
        For Each keyword In {"or", "from", "and"}
            For Each c In keyword
                Press(c)
            Next
            For Each c In keyword
                Press(ChrW(8))
            Next
            Assert.Equal("", editor.Text)
        Next
    End Sub

    ''' <summary>Colour of the last character, read from the Rtf: Mono's SelectionColor misreads it.</summary>
    Private Function LastColor() As Integer
        ' Splitting the colour table on ';' keeps its entries in order, so the number after \cfN
        ' indexes entry N directly.
        Dim table = Regex.Match(editor.Rtf, "\\colortbl ?([^}]*)").Groups(1).Value.Split(";"c)
        ' The last \cf in the document is the one in force for the final character.
        Dim cf = Regex.Matches(editor.Rtf, "\\cf(\d+)").Cast(Of Match)().Last().Groups(1).Value
        Dim rgb = Regex.Match(table(CInt(cf)), "\\red(\d+)\\green(\d+)\\blue(\d+)").Groups
        Return Color.FromArgb(CInt(rgb(1).Value), CInt(rgb(2).Value), CInt(rgb(3).Value)).ToArgb()
    End Function

    <Fact>
    Public Sub EditBeforeTheLastTokenRecoloursIt()
        ' The trailing x cannot follow the condition, so it is reported and coloured red.
        Type("select a from t where a = 1 x")
        Assert.Equal(Color.Red.ToArgb(), LastColor())
        editor.Select(editor.Text.Length - 1, 0)
        ' With the caret just before x, the text becomes "... a = 1 or b = x", which parses, so x
        ' must turn back to black.
        editor.SelectedText = "or b = "
        Application.DoEvents()
        Assert.StartsWith("Parsing Successful in: ", lblParse.Text)
        Assert.Equal(Color.Black.ToArgb(), LastColor())
    End Sub
End Class
