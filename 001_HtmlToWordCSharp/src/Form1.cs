/*
 * Converts an HTML report to a Word document through COM automation, from a form the user never
 * sees. Main puts the HTML path and up to two video paths into the form's fields. When the form is
 * shown, Form1_Shown does all of the work: it starts Word invisibly, loads the HTML into the
 * WebBrowser control, copies everything through the clipboard and pastes it into a new document
 * with 1 cm margins. For each video file that exists, it finds a matching heading line and embeds
 * the file after it as an AVIFile object. It then saves the document and ends the process.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Reflection;
using Microsoft.Office.Interop.Word;
using System.IO;

namespace HtmlToWord_CSharp
{
	public class Form1 : System.Windows.Forms.Form
	{
		private System.Windows.Forms.WebBrowser webBrowser1;
		private string htmlpath;
		/// <summary>
		/// Empty string means no video, because File.Exists returns false for an empty path.
		/// </summary>
		private string FlowAVIpath;  
		private string WarpAVIpath; 

		private System.ComponentModel.Container components = null;

		public Form1()
		{
			//
			// Windows フォーム デザイナ サポートに必要です。
			//
			InitializeComponent();
		}
		
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows フォーム デザイナで生成されたコード
		/// <summary>
		/// デザイナ サポートに必要なメソッドです。このメソッドの内容を
		/// コード エディタで変更しないでください。
		/// </summary>
		private void InitializeComponent()
		{
            this.webBrowser1 = new System.Windows.Forms.WebBrowser();
            this.SuspendLayout();
            // 
            // webBrowser1
            // 
            this.webBrowser1.Location = new System.Drawing.Point(2, 12);
            this.webBrowser1.MinimumSize = new System.Drawing.Size(20, 20);
            this.webBrowser1.Name = "webBrowser1";
            this.webBrowser1.Size = new System.Drawing.Size(336, 355);
            this.webBrowser1.TabIndex = 0;
            //
			// Form1
			// 
			this.ClientSize = new System.Drawing.Size(350, 379);
            this.Controls.Add(this.webBrowser1);
			this.Name = "Form1";
			this.Text = "Form1";
			this.Shown += new System.EventHandler(this.Form1_Shown);
			this.Load += new System.EventHandler(this.Form1_Load);
            this.ResumeLayout(false);
		}
		#endregion

		/// <summary>
		/// アプリケーションのメイン エントリ ポイントです。
		/// </summary>
		[STAThread]
		static void Main(string[] args)
		{ 
			// One argument gives the HTML path with no videos. Three arguments add the two video
			// paths in order.
			if (args.Length == 1)
			{
				Application.Run(new Form1() { htmlpath = args[0], FlowAVIpath = "", WarpAVIpath = "" });
				
			}
			else if (args.Length == 3)
			{
				Application.Run(new Form1() { htmlpath = args[0], FlowAVIpath = args[1], WarpAVIpath = args[2] });
			}
			else
			{
				// Other argument counts give no HTML path, so there is nothing to convert.
				return;
			}
      

			// Form1_Shown ends the process with Environment.Exit, so in practice this is not
			// reached.
			Form1 form1 = new Form1();
			Application.Run(form1);
		}

		/// <summary>
		/// Runs on the STA UI thread, which the WebBrowser control and the clipboard copy both
		/// need.
		/// </summary>
		private void Form1_Shown(object sender, System.EventArgs e)
		{
			object oMissing = System.Reflection.Missing.Value;
			object doNotSave = WdSaveOptions.wdDoNotSaveChanges;

			ApplicationClass WordApp = null;

			try
			{
				// If Word cannot be created the process exits here, so WordApp is never null
				// below.
				WordApp = new ApplicationClass();
			}
			catch (System.Exception)
			{
				MessageBox.Show("Can't find Microsoft Word.");
				System.Environment.Exit(System.Environment.ExitCode);
			}

			// Keep it invisible
			WordApp.Visible = false;

			try
			{
				
				//Word.Doc 
				Microsoft.Office.Interop.Word.Document Doc = WordApp.Documents.Add(ref oMissing, ref oMissing, ref oMissing, ref oMissing);

				//印刷領域を広げる
				WordApp.Selection.PageSetup.RightMargin = WordApp.CentimetersToPoints(1);
				// CentimetersToPoints turns 1 cm into about 28.35 points for each margin.
				WordApp.Selection.PageSetup.LeftMargin = WordApp.CentimetersToPoints(1);
				WordApp.Selection.PageSetup.TopMargin = WordApp.CentimetersToPoints(1);
				WordApp.Selection.PageSetup.BottomMargin = WordApp.CentimetersToPoints(1);


				//Load HTML
				webBrowser1.Visible = false;
				webBrowser1.Navigate(htmlpath);
				// DoEvents pumps pending messages until the page has loaded, so that the whole
				// page is selected and copied below.
				while (webBrowser1.ReadyState != WebBrowserReadyState.Complete)
				{
					Application.DoEvents(); //ナビゲーション完了待ち(イベント取りに行かせる)
				}


				//Copy
				webBrowser1.Document.ExecCommand("SelectAll", true, oMissing);
				Application.DoEvents();
				// Selection is repeated after pumping messages, then Copy puts the page on the
				// clipboard, which is the only link to the Paste below.
				webBrowser1.Document.ExecCommand("SelectAll", true, oMissing);
				webBrowser1.Document.ExecCommand("Copy", true, oMissing);
				Application.DoEvents();

				//Paste to word
				Doc.Content.Paste();
				Application.DoEvents();

				//検索オプションの初期化
				WordApp.Selection.Find.ClearFormatting();
				WordApp.Selection.Find.Replacement.Text = "";//置換文字列をクリア
				// These Find settings stay on the Selection's Find object and are reused by both
				// search loops. Forward = false makes each Execute search backward from the
				// cursor.
				WordApp.Selection.Find.Forward = false;
				WordApp.Selection.Find.Wrap = WdFindWrap.wdFindStop;
				WordApp.Selection.Find.Format = false;
				WordApp.Selection.Find.MatchCase = false;
				WordApp.Selection.Find.MatchWholeWord = false;
				WordApp.Selection.Find.MatchByte = false;
				WordApp.Selection.Find.CorrectHangulEndings = false;
				WordApp.Selection.Find.MatchAllWordForms = false;
				WordApp.Selection.Find.MatchSoundsLike = false;
				WordApp.Selection.Find.MatchWildcards = false;
				WordApp.Selection.Find.MatchFuzzy = false;

				if (System.IO.File.Exists(FlowAVIpath))
				{
					// 最後まで移動
					object wdStory = WdUnits.wdStory;
					// Moving to the end of the document makes the backward search start from the
					// last occurrence.
					WordApp.Selection.EndKey(ref wdStory, ref oMissing);

					// "5.3"という文字列までカーソルを移動
					//  移動するに失敗したら移動しないようにする。
					bool success = false;
					int counter = 0;
					// Tries at most 10 occurrences of "5.3", newest first, and accepts the first
					// whose line also contains "3D". Example: if the last two matches lack "3D"
					// and the third has it, the loop breaks with counter = 2.
					while (success == false && counter < 10)
					{
						WordApp.Selection.Find.Text = "5.3";
						// 見つからない文字列を指定して見つかるまで位置を移動
						if (WordApp.Selection.Find.Execute(ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing) == false)
						{
							break;
						}

						// 見つかった行にカーソルを移動
						object wdLine = WdUnits.wdLine;
						// EndKey moves to the end of the matched line, and HomeKey with wdExtend
						// selects back to its start, so Selection.Text holds the whole line.
						WordApp.Selection.EndKey(ref wdLine, ref oMissing);

						//LOCATE LINE START POSITION.
						object wdExtend = WdMovementType.wdExtend;
						WordApp.Selection.HomeKey(ref wdLine, ref wdExtend);

						// check
						if (WordApp.Selection.Text.Contains("3D"))
						{
							success = true;
							break;
						}

						//左にカーソル位置を移動
						object myunitValue = Microsoft.Office.Interop.Word.WdUnits.wdCharacter;
						object countValue = 1;
						// Stepping one character left makes the next backward search begin before
						// the line just rejected.
						WordApp.Selection.MoveLeft(ref myunitValue, ref countValue, ref oMissing);
						counter++;
					}

					// 挿入のために右にカーソル位置を移動
					if (success == true)
					{
						object myunitValue = Microsoft.Office.Interop.Word.WdUnits.wdCharacter;
						object countValue = 1;
						// Moves to the end of the selected line so TypeParagraph starts a new
						// paragraph after it for the object.
						WordApp.Selection.MoveRight(ref myunitValue, ref countValue, ref oMissing);

						// 段落挿入
						WordApp.Selection.TypeParagraph();

						// オブジェクトのタイプ名、ファイル名、埋め込み方式の有無、ファイルへのリンクのあり無し、それ以外は未指定
						object classType = "AVIFile";
						object fileName = FlowAVIpath;
						object link = false;
						object saveWithDocument = false;

						// wordにアイコンを貼り付ける
						try
						{
							// Any failure to insert is ignored, which leaves the empty paragraph
							// in place and carries on.
							WordApp.Selection.InlineShapes.AddOLEObject(ref classType, ref fileName, ref link, ref saveWithDocument, ref oMissing, ref oMissing, ref oMissing, ref oMissing);
						}
						catch (System.Exception)
						{
						}

					}
				}

				if (System.IO.File.Exists(WarpAVIpath))
				{
					// 最後まで移動
					object wdStory = WdUnits.wdStory;
					// Same search as above but for "5.6". It restarts from the document end, so
					// the earlier insertion does not change where it begins.
					WordApp.Selection.EndKey(ref wdStory, ref oMissing);

					// "5.6"という文字列までカーソルを移動
					//  移動するに失敗したら移動しないようにする。
					bool success = false;
					int counter = 0;
					while (success == false && counter < 10)
					{
						WordApp.Selection.Find.Text = "5.6";
						// 見つからない文字列を指定して見つかるまで位置を移動
						if (WordApp.Selection.Find.Execute(ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing) == false)
						{
							break;
						}

						// 見つかった行にカーソルを移動
						object wdLine = WdUnits.wdLine;
						WordApp.Selection.EndKey(ref wdLine, ref oMissing);

						//LOCATE LINE START POSITION.
						object wdExtend = WdMovementType.wdExtend;
						WordApp.Selection.HomeKey(ref wdLine, ref wdExtend);

						// check
						if (WordApp.Selection.Text.Contains("3D"))
						{
							success = true;
							break;
						}

						//左にカーソル位置を移動
						object myunitValue = Microsoft.Office.Interop.Word.WdUnits.wdCharacter;
						object countValue = 1;
						WordApp.Selection.MoveLeft(ref myunitValue, ref countValue, ref oMissing);
						counter++;
					}

					// 挿入のために右にカーソル位置を移動
					if (success == true)
					{
						object myunitValue = Microsoft.Office.Interop.Word.WdUnits.wdCharacter;
						object countValue = 1;
						WordApp.Selection.MoveRight(ref myunitValue, ref countValue, ref oMissing);

						// 段落挿入
						WordApp.Selection.TypeParagraph();

						// オブジェクトのタイプ名、ファイル名、埋め込み方式の有無、ファイルへのリンクのあり無し、それ以外は未指定
						object classType = "AVIFile";
						object fileName = WarpAVIpath;
						object link = false;
						object saveWithDocument = false;

						// wordにアイコンを貼り付ける
						try
						{
							WordApp.Selection.InlineShapes.AddOLEObject(ref classType, ref fileName, ref link, ref saveWithDocument, ref oMissing, ref oMissing, ref oMissing, ref oMissing);
						}
						catch (System.Exception)
						{
						}

					}
				}


				// The output sits next to the input with ".doc" appended, e.g. report.html becomes
				// report.html.doc.
				object filename = htmlpath + ".doc";
				try
				{
					Doc.SaveAs(ref filename, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing);
					
				}
				catch (System.Exception)
				{
					// A failed save only shows a message, and the document is still closed, without
					// saving, and Word quit below.
					MessageBox.Show("Some exception has occurred(File has opened?)", "error");
				}
				//Close Word application
				((_Document)Doc).Close(ref doNotSave, ref oMissing, ref oMissing);
				WordApp.Quit(ref oMissing, ref oMissing, ref oMissing);
				// Releasing the COM reference and forcing a collection lets remaining runtime
				// wrappers be finalized so Word can shut down.
				System.Runtime.InteropServices.Marshal.ReleaseComObject(WordApp);
				WordApp = null;

				

				GC.Collect();
			}
			catch (System.Runtime.InteropServices.COMException ex)
			{
				// Word is quit without saving, so that no hidden Word is left running.
				MessageBox.Show(ex.Message, "error");
				WordApp.Quit(ref doNotSave, ref oMissing, ref oMissing);
            }
			// Reached after normal completion and after any COMException from the block above,
			// which is shown.
			System.Environment.Exit(System.Environment.ExitCode);
		}

		private void Form1_Load(object sender, System.EventArgs e)
		{
			// Load runs before the form is first shown, so the window is minimized, hidden and
			// kept off the taskbar while Form1_Shown works.
			this.WindowState = FormWindowState.Minimized;
			this.Visible = false;
			this.ShowInTaskbar = false;
		}

	}
}
