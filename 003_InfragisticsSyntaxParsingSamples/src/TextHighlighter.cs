/*
 * Base for RichTextBox syntax colouring that debounces typing and parses off the UI thread. An
 * edit restarts a timer, and after 500 ms without edits the tick marshals HighlightText to the UI
 * thread, which queues the box's text under lockObject. The AutoHighlightStart loop takes that
 * text, calls the subclass's Parse, passes the result to AssignParseResult unless newer text was
 * queued meanwhile, and invokes HighlightTextInternal on the UI thread. That method locks
 * painting, saves scroll and selection, lets the subclass rebuild the Rtf, recolours one-character
 * runs, then restores everything and unlocks. Redraw, the event mask, scrolling and coloured
 * underlines are driven by Win32 messages through P/Invoke.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace Infragistics.SyntaxParsing.Samples
{
    public abstract class TextHighlighter : IDisposable
    {
        #region Member Variables

        /// <summary>
        /// Win32 window messages; the EM_ codes are rich edit messages numbered from WM_USER.
        /// </summary>
        private const int WM_SETREDRAW = 0x000B;
        private const int WM_USER = 0x0400;
        private const int EM_GETEVENTMASK = (WM_USER + 59);
        private const int EM_SETEVENTMASK = (WM_USER + 69);

        /// <summary>
        /// The SB_ values select the bar for GetScrollPos and SetScrollPos, and the WM_ scroll
        /// messages are posted so the content follows the restored bar.
        /// </summary>
        private const int SB_HORZ = 0;
        private const int SB_VERT = 1;
        private const int WM_HSCROLL = 0x0114;
        private const int WM_VSCROLL = 0x0115;

        private const int SB_THUMBPOSITION = 4;

        private const int UNDO_BUFFER = 100;

        /// <summary>
        /// Flags for EM_SETCHARFORMAT: apply to the selection only, treat the underline type field
        /// as valid, and turn underlining on.
        /// </summary>
        private const int SCF_SELECTION = 0x0001;
        private const int CFM_UNDERLINETYPE = 0x00800000;
        private const int CFE_UNDERLINE = 0x0004;
        private const int EM_SETCHARFORMAT = (WM_USER + 68);
        private const int EM_GETCHARFORMAT = (WM_USER + 58);

        private const int UNDERLINE_COLOR_RED = 0x0050;

        /// <summary>
        /// {0} takes the font name and {1} the serialized colour entries. The table opens with an
        /// empty entry, so \cf0 is the default colour and the first serialized colour is \cf1.
        /// </summary>
        internal const string RtfHeaderTemplate = @"{\rtf1\ansi\deff0{\fonttbl{\f0\fnil\fcharset0 {0};}}{\colortbl;{1}}\viewkind4\uc1\pard\lang1033\f0\fs20";

        /// <summary>
        /// In milliseconds, this is both the debounce delay after an edit and the worker loop's
        /// idle sleep.
        /// </summary>
        private const int REFRESH_INTERVAL = 500;
        private static Encoding TextEncoding = CodeEditorBase.TextEncoding;
        /// <summary>
        /// Static, so one lock is shared by every highlighter instance. It guards the textChanged
        /// and currentText handoff between the UI thread and the worker.
        /// </summary>
        public static Object lockObject = new Object();
        protected RichTextBox textBox;
        /// <summary>
        /// Runs AutoHighlightStart from construction until isDisposing is set.
        /// </summary>
        private Thread threadAutoHighlight;
        private bool isDisposing;
        /// <summary>
        /// Together with currentText, this is the pending request. HighlightText sets both and the
        /// worker takes them, always under lockObject.
        /// </summary>
        private bool textChanged ;
        private string currentText;
        /// <summary>
        /// The colours of the one-character runs of the Rtf being built, by position. Mono's RTF
        /// reader gives such a run the colour of the run before it, so they are coloured again.
        /// </summary>
        private Dictionary<int, Color> singleCharacterRuns = new Dictionary<int, Color>();

        #endregion //Member Variables
        
        #region UndoItem
        /// <summary>
        /// Summary description for UndoItem.
        /// </summary>
        private class UndoItem
        {
            public string Text;
            public int Position ;
            public Point ScrollPosition;

            public UndoItem( string text, int position, Point scroll )
            {
                Text = text ;
                Position = position ;
                ScrollPosition = scroll ;
            }
        }//UndoItem
		
        #endregion //UndoItem
        
        #region CHARFORMAT

        /// <summary>
        /// Passed by reference to EM_SETCHARFORMAT and laid out sequentially, so the field order
        /// must stay as it is. Underline fills in cbSize from Marshal.SizeOf so the control knows
        /// the structure's size.
        /// </summary>
        private struct CHARFORMAT
        {
            public int cbSize;
            public UInt32 dwMask;
            public UInt32 dwEffects;
            public int yHeight;
            public int yOffset;
            public int crTextColor;
            public byte bCharSet;
            public byte bPitchAndFamily;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public char[] szFaceName;
            public Int16 wWeight;
            public Int16 sSpacing;
            public int crBackColor;
            public int LCID;
            public uint dwReserved;
            public Int16 sStyle;
            public Int16 wKerning;
            public byte bUnderlineType;
            public byte bAnimation;
            public byte bRevAuthor;
        }

        #endregion //CHARFORMAT

        #region Constructor

        /// <summary>
        /// The text box must not be null. The worker thread starts here and keeps polling until
        /// Dispose.
        /// </summary>
        protected TextHighlighter(RichTextBox textbox)
        {
            this.textBox = textbox;
            // Created stopped. TextChanged arms it, giving a 500 ms debounce before re-highlighting.
            this.timer = new System.Threading.Timer(new TimerCallback(OnTimerTick), null, Timeout.Infinite, TextHighlighter.REFRESH_INTERVAL );
            textBox.TextChanged += new EventHandler(Textbox_TextChanged);
            textBox.SelectionChanged += new EventHandler(Textbox_SelectionChanged);
            // Disposing the box disposes the highlighter too, stopping the timer and the worker
            // with it.
            textBox.Disposed += new EventHandler(Textbox_Disposed);
            threadAutoHighlight = new Thread(new ThreadStart(AutoHighlightStart));
            threadAutoHighlight.Start();
        }

        #endregion //Constructor	

        #region Events
		
        #region Highlighting

        public event EventHandler Highlighting;

        #endregion //Highlighting
		
        #region HighlightComplete

        public event EventHandler HighlightComplete;

        #endregion //HighlightComplete
        
        #endregion //Events

        #region Properties
		
        #region HScrollPos

        /// <summary>
        /// Reading gives the bar's thumb position. Writing moves the bar and posts WM_HSCROLL with
        /// SB_THUMBPOSITION in the low word and the position in the high word: for 3, that is 4 +
        /// 196608 = 196612.
        /// </summary>
        private int HScrollPos
        {
            get { return GetScrollPos((int)textBox.Handle, SB_HORZ); }
            set
            {
                SetScrollPos(textBox.Handle, SB_HORZ, value, true);
                PostMessageA(textBox.Handle, WM_HSCROLL, SB_THUMBPOSITION + 0x10000 * value, 0);
            }
        }

        #endregion //HScrollPos
        
        #region VScrollPos

        /// <summary>
        /// Same as HScrollPos, but for the vertical bar with WM_VSCROLL.
        /// </summary>
        private int VScrollPos
        {
            get { return GetScrollPos((int)textBox.Handle, SB_VERT); }
            set
            {
                SetScrollPos(textBox.Handle, SB_VERT, value, true);
                PostMessageA(textBox.Handle, WM_VSCROLL, SB_THUMBPOSITION + 0x10000 * value, 0);
            }
        }

        #endregion //VScrollPos	
        
        #endregion //Properties	

        #region Methods

        #region Lock

        /// <summary>
        /// Turns painting off and saves the current event mask in stateLocked. That saved value
        /// also acts as the locked flag that makes Textbox_TextChanged ignore changes made while
        /// recolouring. Must be paired with Unlock.
        /// </summary>
        public void Lock()
        {
            SendMessage(textBox.Handle, WM_SETREDRAW, 0, IntPtr.Zero);
            this.stateLocked = SendMessage(textBox.Handle, EM_GETEVENTMASK, 0, IntPtr.Zero);
        }

        #endregion //Lock	

        #region Member Variables

        protected IntPtr stateLocked = IntPtr.Zero;

        #endregion //Member Variables

        #region OnMessagesResumed

        protected virtual void OnMessagesResumed()
        {
        }

        #endregion //OnMessagesResumed	

        #region Unlock

        /// <summary>
        /// The mask is restored first. The subclass hook then runs while painting is still off, so
        /// underlines appear in the same repaint. Finally redraw is enabled and Invalidate repaints
        /// the whole box at once.
        /// </summary>
        public void Unlock()
        {
            SendMessage(textBox.Handle, EM_SETEVENTMASK, 0, this.stateLocked);
            OnMessagesResumed();
            SendMessage(textBox.Handle, WM_SETREDRAW, 1, IntPtr.Zero);
            this.stateLocked = IntPtr.Zero;
            textBox.Invalidate();
        }

        #endregion //Unlock

        #region Suspend/Resume

        /// <summary>
        /// While suspended, each edit queues a highlight at once instead of waiting for the
        /// debounce timer.
        /// </summary>
        public void Suspend()
        {
            this.suspended = true;
        }

        bool suspended = false;
        public void Resume()
        {
            this.suspended = false;
        }

        #endregion //Suspend/Resume	

        #region Event Handlers

        #region Textbox_TextChanged

        private System.Threading.Timer timer = null;
        /// <summary>
        /// Each edit restarts the 500 ms countdown. With a keystroke every 200 ms, no highlight is
        /// queued until typing pauses for 500 ms.
        /// </summary>
        private void Textbox_TextChanged(Object sender, EventArgs e)
        {
            if (stateLocked != IntPtr.Zero)
                return;

            if (this.suspended)
                this.HighlightText();
            else
                this.timer.Change(REFRESH_INTERVAL, TextHighlighter.REFRESH_INTERVAL);
        }

        #endregion //Textbox_TextChanged

        #region Textbox_SelectionChanged

        private void Textbox_SelectionChanged(Object sender, EventArgs e)
        {
            OnTextBoxSelectionChanged(textBox.SelectionStart);
        }

        #endregion //Textbox_SelectionChanged

        #region Textbox_Disposed

        private void Textbox_Disposed(Object sender, EventArgs e)
        {
            Dispose();
        }

        #endregion //Textbox_Disposed	

        #endregion //Event Handlers

        #region HighlightText

        /// <summary>
        /// Only queues a request and does no colouring itself. A newer call overwrites text that
        /// has not been taken yet, so only the latest text is parsed. It reads textBox.Text, so it
        /// has to run on the UI thread.
        /// </summary>
        public void HighlightText()
        {
            lock (lockObject)
            {
                textChanged = true;
                currentText = textBox.Text;
            }
        }

        /// <summary>
        /// Invoked on the UI thread by the worker, which waits until this returns.
        /// </summary>
        private void HighlightTextInternal()
        {
            // Text typed since the parsed text was queued would be lost; the debounce timer queues
            // it again.
            if (textBox.Text != this.currentText)
                return;

            if (Highlighting != null)
                Highlighting(this, EventArgs.Empty);

            Lock();
            int hScrollPos = this.HScrollPos;
            int vScrollPos = this.VScrollPos;
            // Scroll positions and selection are saved here so they can be put back after
            // HighlightTextCore replaces the content.
            int selStart = textBox.SelectionStart;
            int selLength = textBox.SelectionLength;
            HighlightTextCore();
            // Recolours the runs NoteRun collected while the Rtf was built. The dictionary is
            // cleared so the next build starts empty. This moves the selection, which is why it is
            // restored afterwards.
            foreach (KeyValuePair<int, Color> run in this.singleCharacterRuns)
            {
                textBox.Select(run.Key, 1);
                textBox.SelectionColor = run.Value;
            }
            this.singleCharacterRuns.Clear();
            textBox.Select(selStart, selLength);
            this.HScrollPos = hScrollPos;
            this.VScrollPos = vScrollPos;
            Unlock();
            if (HighlightComplete != null)
                HighlightComplete(this, EventArgs.Empty);
        }

        #endregion //HighlightText

        #region Underline

        /// <summary>
        /// Positions at or past the end of the text are ignored. With clear set, the underline type
        /// is reset to zero. Only the underline type is in the mask, so colour and font are left
        /// alone. Afterwards the caret goes back to its old start with nothing selected, so an
        /// earlier selection length is not kept.
        /// </summary>
        internal void Underline(int selStart, int selLength, bool clear)
        {
            if (selStart >= textBox.Text.Length)
                return;
            
        	byte colorBit = clear ? (byte)0 : (byte)TextHighlighter.UNDERLINE_COLOR_RED;
            byte underlineBit = clear ? (byte)0 : (byte)0x08;

            CHARFORMAT cf = new CHARFORMAT();
            cf.cbSize = Marshal.SizeOf(cf);
            cf.dwMask = CFM_UNDERLINETYPE;

            if (!clear)
                cf.dwEffects = CFE_UNDERLINE;

            cf.bUnderlineType = (byte)(underlineBit | colorBit);
            int oldSelectionStart = textBox.SelectionStart;
            textBox.SelectionStart = selStart;
            textBox.SelectionLength = selLength;
            HandleRef hr = new HandleRef(textBox, textBox.Handle);
            SendMessage(hr, EM_SETCHARFORMAT, SCF_SELECTION, ref cf);
            textBox.SelectionStart = oldSelectionStart;
            textBox.SelectionLength = 0;
        }

        #endregion //Underline

        #region NoteRun

        /// <summary>
        /// Notes a run of text written to the Rtf in <paramref name="color"/> (empty for the text
        /// box's own), to colour it again if it is one character. Whitespace shows no colour (and a
        /// line break passes its colour to the next line).
        /// </summary>
        protected void NoteRun(int position, string text, Color color)
        {
            // Runs are keyed by position, so a later note at the same position replaces the
            // earlier one.
            if (text.Length == 1 && !char.IsWhiteSpace(text, 0))
                this.singleCharacterRuns[position] = color.IsEmpty ? textBox.ForeColor : color;
        }

        #endregion //NoteRun

        #region Unicode

        public StringBuilder Unicode(StringBuilder sb)
        {
            int index = 0;
            StringBuilder s = new StringBuilder();
            for (index = 0; index <= sb.Length - 1; index++)
            {
                char mychar = sb[index];
                if (mychar < 127)
                {
                    s.Append(mychar);
                }
                else
                {
                    s.Append(@"\u");
                    s.Append(((int)mychar).ToString());
                    s.Append(@"?");
                }
            }
            return s;
        }

        #endregion //Unicode
        
        #region AutoHighlightStart

        private void AutoHighlightStart()
        {
            String text = String.Empty;
            while (!isDisposing)
            {
                bool queued;
                // The flag is cleared while the text is taken, so an edit made during the parse
                // sets it again.
                lock (lockObject)
                {
                    queued = textChanged;
                    if (textChanged)
                    {
                        textChanged = false;
                        text = currentText;
                    }
                }

                if (!queued)
                    System.Threading.Thread.Sleep(REFRESH_INTERVAL);
                else
                {
                    // Parsed as the box holds it once recoloured: the RTF gives "\n" for each CRLF,
                    // which Mono's Text keeps.
                    object parsed = Parse(text.Replace("\r\n", "\n"));
                    // If newer text was queued during the parse, this result is dropped. The
                    // continue skips the sleep and parses the newer text straight away.
                    lock (lockObject)
                    {
                        if (textChanged)
                            continue;

                        AssignParseResult(parsed);
                    }

                    textBox.Invoke(new MethodInvoker(HighlightTextInternal));
                }
            }
        }

        #endregion //AutoHighlightStart	

        #region AddRtfHeader
        
        /// <summary>
        /// Default header with a fixed font and a three-colour table. Subclasses may override it.
        /// </summary>
        protected virtual void AddRtfHeader(StringBuilder sb)
        {
            sb.Insert(0, @"{\rtf1\ansi\deff0{\fonttbl{\f0\fnil\fcharset0 Consolas;}}{\colortbl;\red255\green0\blue0;\red0\green128\blue0;\red0\green0\blue255;}\viewkind4\uc1\pard\lang1033\f0\fs20");
        }

        #endregion //AddRtfHeader

        #region AddRtfEnd

        /// <summary>
        /// Closes the group opened by {\rtf1 in the header.
        /// </summary>
        protected void AddRtfEnd(StringBuilder sb)
        {
            sb.Append("}");
        }

        #endregion //AddRtfEnd

        #region SerializeColors

        /// <summary>
        /// A null sequence gives an empty string. An empty Color adds no entry, so the colours
        /// after it end up one table index lower.
        /// </summary>
        internal static string SerializeColors(IEnumerable<Color> colors)
        {
            if (colors == null)
                return String.Empty;

            StringBuilder sb = new StringBuilder();
            foreach (Color color in colors)
            {
                sb.Append(ColorToRtf(color));
            }
            return sb.ToString();
        }

        #endregion //SerializeColors

        #region VerifyEncoding

        /// <summary>
        /// Returns the same builder for ASCII, and otherwise a new escaped builder from Unicode.
        /// </summary>
        protected StringBuilder VerifyEncoding(StringBuilder sb)
        {
            if( TextEncoding == Encoding.ASCII )
                return sb;
			return Unicode( sb );
        }

        #endregion //VerifyEncoding		

        #region Dispose

        /// <summary>
        /// The flag ends the worker loop and makes later timer ticks return. The worker may be
        /// sleeping or waiting in Invoke, so Dispose waits up to one second before aborting it.
        /// </summary>
        public void Dispose()
        {
            this.isDisposing = true;
            this.timer.Dispose();
            this.threadAutoHighlight.Join(1000);
            if (this.threadAutoHighlight.IsAlive)
                this.threadAutoHighlight.Abort();
		}	

        #endregion //Dispose	

        #region OnTimerTick

        /// <summary>
        /// Runs on a thread-pool thread, so HighlightText is marshalled to the UI. The timer is
        /// stopped first, until the next edit, so that an edit made meanwhile arms it again.
        /// </summary>
        private void OnTimerTick(object state)
        {
            // A tick can still come after the text box is gone.
            if (this.isDisposing)
                return;

            timer.Change(Timeout.Infinite,REFRESH_INTERVAL);
            textBox.Invoke(new MethodInvoker(HighlightText));
        }

        #endregion //OnTimerTick	

        #endregion // Methods	
		
        #region Helper methods

        #region ColorToRtf

        /// <summary>
        /// Color.FromArgb(0, 128, 0) gives \red0\green128\blue0; and alpha is dropped. An empty
        /// colour gives an empty string.
        /// </summary>
        internal static string ColorToRtf(Color color) 
        {
            if (color.IsEmpty)
                return String.Empty; 

            return String.Format("\\red{0}\\green{1}\\blue{2};", color.R, color.G, color.B);
        }
		
        #endregion //ColorToRtf	

        #region EscapeForRtf

        /// <summary>
        /// Backslash is escaped first so the escapes added for braces are not doubled. CRLF is
        /// made a lone LF first so it yields only one \par.
        /// </summary>
        internal static String EscapeForRtf(String value)
        {
            if (String.IsNullOrEmpty(value))
                return String.Empty;

            value = value.Replace("\\", "\\\\");
            value = value.Replace("{", "\\{");
            value = value.Replace("}", "\\}");
            value = value.Replace("\r\n", "\n");
            // For example, "a\r\nb" becomes "a\par\nb".
            value = value.Replace("\n", "\\par\n");

            return value;
        }//EscapeForRtf	

        #endregion //EscapeForRtf	

        #region Abstract methods

        /// <summary>
        /// Receives the caret position on every SelectionChanged of the box.
        /// </summary>
        internal abstract void OnTextBoxSelectionChanged(int selectionStart);

        #region HighlightTextCore
		
        /// <summary>
        /// Runs on the UI thread inside HighlightTextInternal, after Highlighting is raised and
        /// while the box is locked.
        /// </summary>
        protected abstract void HighlightTextCore();

        #endregion //HighlightTextCore

        #region Parse

        /// <summary>
        /// Runs on the worker thread with text whose CRLFs are already LFs.
        /// </summary>
        protected abstract object Parse(string text);

        #endregion//Parse

        #region AssignParseResult

        /// <summary>
        /// Called on the worker thread while lockObject is held, and only when no newer text has
        /// been queued.
        /// </summary>
        protected abstract void AssignParseResult(object value);

        #endregion // AssignParseResult

        #endregion//Abstract methods

        #endregion //Helper methods	

        #region P/Invokes

        /// <summary>
        /// Two overloads share the SendMessage entry point; the second passes CHARFORMAT by
        /// reference for EM_SETCHARFORMAT.
        /// </summary>
        [DllImport("user32", EntryPoint = "SendMessage", CharSet = CharSet.Auto)]
        private static extern IntPtr SendMessage(IntPtr hWnd,
            int msg, int wParam, IntPtr lParam);

        [DllImport("user32", EntryPoint = "SendMessage", CharSet = CharSet.Auto)]
        private static extern int SendMessage(HandleRef hWnd, int msg,
            Int32 wParam, ref CHARFORMAT lp);

        [DllImport("user32.dll", EntryPoint = "PostMessageA")]
        static extern bool PostMessageA(IntPtr hWnd, int nBar, int wParam, int lParam);

        [DllImport("user32.dll", EntryPoint = "GetScrollPos", CharSet = CharSet.Auto)]
        static extern int GetScrollPos(int hWnd, int nBar);

        [DllImport("user32.dll", EntryPoint = "SetScrollPos")]
        static extern int SetScrollPos(IntPtr hWnd, int nBar, int nPos, bool bRedraw);

        #endregion //P/Invokes

    }//eofc
}
