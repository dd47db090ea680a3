Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Parts_Of_Speech.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Line {0}, Column {1}.
        '''</summary>
        Friend ReadOnly Property CursorPosition() As String
            Get
                Return ResourceManager.GetString("CursorPosition", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to There was an error importing the grammar file..
        '''</summary>
        Friend ReadOnly Property ErrorImportMessage() As String
            Get
                Return ResourceManager.GetString("ErrorImportMessage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Error Importing Grammar.
        '''</summary>
        Friend ReadOnly Property ErrorImportTitle() As String
            Get
                Return ResourceManager.GetString("ErrorImportTitle", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to am|are|is|was|were|being|be|been|can|could|have|had|has|may|might|must|shall|should|will|would|do|does|did|get|gets|got.
        '''</summary>
        Friend ReadOnly Property helping_verbs() As String
            Get
                Return ResourceManager.GetString("helping_verbs", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Error: {0}.
        '''</summary>
        Friend ReadOnly Property ParsingError() As String
            Get
                Return ResourceManager.GetString("ParsingError", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Parsing Successful in: {0}.
        '''</summary>
        Friend ReadOnly Property ParsingSuccess() As String
            Get
                Return ResourceManager.GetString("ParsingSuccess", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to (* EBNF grammar for the parts of speech sample.                          *)
        '''(* A poem is a series of lines; a line is a run of plain words that ends  *)
        '''(* in a word carrying its punctuation, so &quot;red.&quot; is a single token.       *)
        '''poem = line, {line};
        '''line = {word}, punctuated_word;
        '''word = ?RegularExpression? &quot;[A-Za-z&apos;]+&quot;;
        '''punctuated_word = ?RegularExpression? &quot;[A-Za-z&apos;]+[.,;:!?]&quot;;.
        '''</summary>
        Friend ReadOnly Property PartsOfSpeech_EBNF() As String
            Get
                Return ResourceManager.GetString("PartsOfSpeech_EBNF", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Roses are red. Violets are blue. All my base. Are belong to you..
        '''</summary>
        Friend ReadOnly Property Poem() As String
            Get
                Return ResourceManager.GetString("Poem", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to i|you|he|she|it|we|us|they|them|me|my|mine|myself|yourself|herself|himself|itself|ourselves|yourselves|themselves|his|her|hers|its|our|ours|your|yours|their|theirs|who|whom|which|that|whose|this|these|those.
        '''</summary>
        Friend ReadOnly Property pronouns() As String
            Get
                Return ResourceManager.GetString("pronouns", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
