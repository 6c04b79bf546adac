/*
 * Stand-in for Word's automation library (Microsoft.Office.Interop.Word). Word is a host program
 * that this machine does not have, and there is no COM, so this plain stand-in holds only what the
 * converter uses. A document is text whose paragraphs end with "\r", and a line is a paragraph. The
 * selection is a start and an end in that text. An embedded object stands in the text as one mark
 * character, and SaveAs writes the text with each object as its own line "[ClassType FileName]".
 * Settings that are not named here as acted on are kept but not acted on.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace Microsoft.Office.Interop.Word
{
	public enum WdUnits { wdCharacter, wdLine, wdStory }

	public enum WdMovementType { wdExtend }

	public enum WdFindWrap { wdFindStop }

	public enum WdSaveOptions { wdDoNotSaveChanges }

	public class ApplicationClass
	{
		public ApplicationClass()
		{
			Documents = new Documents(this);
		}

		public bool Visible { get; set; }

		public Documents Documents { get; }

		public Selection Selection { get; internal set; }

		public float CentimetersToPoints(float Centimeters)
		{
			return Centimeters * 72 / 2.54f;
		}

		public void Quit(ref object SaveChanges, ref object Unused2, ref object Unused3)
		{
		}
	}

	public class Documents
	{
		private readonly ApplicationClass app;

		internal Documents(ApplicationClass app)
		{
			this.app = app;
		}

		/// <summary>
		/// Adds an empty document, and the application's selection moves to its start.
		/// </summary>
		public Document Add(ref object Template, ref object Unused2, ref object Unused3, ref object Visible)
		{
			Document doc = new Document();
			app.Selection = new Selection(doc);
			return doc;
		}
	}

	public interface _Document
	{
		void Close(ref object SaveChanges, ref object Unused2, ref object Unused3);
	}

	public class Document : _Document
	{
		internal const char ObjectMark = '\u0001';
		internal string Text = "";
		/// <summary>
		/// Each embedded object as "[ClassType FileName]", in the order of their marks in Text.
		/// </summary>
		internal readonly List<string> Objects = new List<string>();

		public Range Content
		{
			get { return new Range(this); }
		}

		public void SaveAs(ref object FileName, ref object Unused2, ref object Unused3, ref object Unused4, ref object Unused5, ref object Unused6, ref object Unused7, ref object Unused8, ref object Unused9, ref object Unused10, ref object Unused11, ref object Unused12, ref object Unused13, ref object Unused14, ref object Unused15, ref object Unused16)
		{
			StringBuilder text = new StringBuilder();
			int next = 0;
			foreach (char c in Text)
			{
				text.Append(c == ObjectMark ? Objects[next++] : c == '\r' ? Environment.NewLine : c.ToString());
			}
			File.WriteAllText((string)FileName, text.ToString());
		}

		public void Close(ref object SaveChanges, ref object Unused2, ref object Unused3)
		{
		}
	}

	/// <summary>
	/// The whole document, as Document.Content gives it.
	/// </summary>
	public class Range
	{
		private readonly Document doc;

		internal Range(Document doc)
		{
			this.doc = doc;
		}

		/// <summary>
		/// Replaces the range with the clipboard's text, its line ends made "\r".
		/// </summary>
		public void Paste()
		{
			doc.Text = Clipboard.GetText().Replace("\r\n", "\r").Replace('\n', '\r');
			doc.Objects.Clear();
		}
	}

	public class PageSetup
	{
		public float LeftMargin { get; set; }
		public float RightMargin { get; set; }
		public float TopMargin { get; set; }
		public float BottomMargin { get; set; }
	}

	public class Selection
	{
		internal readonly Document Doc;
		internal int Start, End;

		internal Selection(Document doc)
		{
			Doc = doc;
			Find = new Find(this);
			InlineShapes = new InlineShapes(this);
		}

		public PageSetup PageSetup { get; } = new PageSetup();

		public Find Find { get; }

		public InlineShapes InlineShapes { get; }

		public string Text
		{
			get { return Doc.Text.Substring(Start, End - Start); }
		}

		/// <summary>
		/// Goes to the end of the story, or to the end of the line that holds the selection's end.
		/// </summary>
		public void EndKey(ref object Unit, ref object Extend)
		{
			int at = Doc.Text.IndexOf('\r', End);
			Go(Equals(Unit, WdUnits.wdStory) || at < 0 ? Doc.Text.Length : at, Extend, true);
		}

		/// <summary>
		/// Goes to the start of the story, or to the start of the line that holds the selection's
		/// start.
		/// </summary>
		public void HomeKey(ref object Unit, ref object Extend)
		{
			Go(Equals(Unit, WdUnits.wdStory) || Start == 0 ? 0 : Doc.Text.LastIndexOf('\r', Start - 1) + 1, Extend, false);
		}

		/// <summary>
		/// wdExtend moves only the end that lies in the direction of the move, and otherwise the
		/// selection collapses there.
		/// </summary>
		private void Go(int at, object Extend, bool toEnd)
		{
			if (!Equals(Extend, WdMovementType.wdExtend))
			{
				Start = End = at;
			}
			else if (toEnd)
			{
				End = at;
			}
			else
			{
				Start = at;
			}
		}

		/// <summary>
		/// Collapses a selection to its start, or else moves Count characters left.
		/// </summary>
		public void MoveLeft(ref object Unit, ref object Count, ref object Extend)
		{
			Start = End = Start != End ? Start : Math.Max(0, Start - (int)Count);
		}

		/// <summary>
		/// Collapses a selection to its end, or else moves Count characters right.
		/// </summary>
		public void MoveRight(ref object Unit, ref object Count, ref object Extend)
		{
			Start = End = Start != End ? End : Math.Min(Doc.Text.Length, End + (int)Count);
		}

		/// <summary>
		/// Inserts "\r" at the cursor, which then stands after it.
		/// </summary>
		public void TypeParagraph()
		{
			Insert("\r");
		}

		internal void Insert(string text)
		{
			Doc.Text = Doc.Text.Insert(Start, text);
			Start = End = Start + text.Length;
		}
	}

	public class InlineShapes
	{
		private readonly Selection selection;

		internal InlineShapes(Selection selection)
		{
			this.selection = selection;
		}

		/// <summary>
		/// Inserts the object at the cursor.
		/// </summary>
		public void AddOLEObject(ref object ClassType, ref object FileName, ref object Unused3, ref object Unused4, ref object Unused5, ref object Unused6, ref object Unused7, ref object Unused8)
		{
			int before = selection.Doc.Text.Substring(0, selection.Start).Split(Document.ObjectMark).Length - 1;
			selection.Doc.Objects.Insert(before, "[" + ClassType + " " + FileName + "]");
			selection.Insert(Document.ObjectMark.ToString());
		}
	}

	public class Replacement
	{
		public string Text { get; set; }
	}

	public class Find
	{
		private readonly Selection selection;

		internal Find(Selection selection)
		{
			this.selection = selection;
		}

		public string Text { get; set; }
		public Replacement Replacement { get; } = new Replacement();
		public bool Forward { get; set; } = true;
		public WdFindWrap Wrap { get; set; }
		public bool Format { get; set; }
		public bool MatchCase { get; set; }
		public bool MatchWholeWord { get; set; }
		public bool MatchByte { get; set; }
		public bool CorrectHangulEndings { get; set; }
		public bool MatchAllWordForms { get; set; }
		public bool MatchSoundsLike { get; set; }
		public bool MatchWildcards { get; set; }
		public bool MatchFuzzy { get; set; }

		/// <summary>
		/// Formatting is not searched, so there is none to clear.
		/// </summary>
		public void ClearFormatting()
		{
		}

		/// <summary>
		/// Searches for Text backward from the selection's start, or forward from its end, ignoring
		/// case unless MatchCase. A match is selected; otherwise the selection stays as it was.
		/// </summary>
		public bool Execute(ref object Unused1, ref object Unused2, ref object Unused3, ref object Unused4, ref object Unused5, ref object Unused6, ref object Unused7, ref object Unused8, ref object Unused9, ref object Unused10, ref object Unused11, ref object Unused12, ref object Unused13, ref object Unused14, ref object Unused15)
		{
			string text = selection.Doc.Text;
			StringComparison comparison = MatchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
			int at = Forward ? text.IndexOf(Text, selection.End, comparison)
				: selection.Start == 0 ? -1 : text.LastIndexOf(Text, selection.Start - 1, comparison);
			if (at < 0)
			{
				return false;
			}
			selection.Start = at;
			selection.End = at + Text.Length;
			return true;
		}
	}
}
