/*
 * Main window of a web crawler that indexes what it fetches. On load it disables the start button
 * if the DataServices connection failed. Otherwise it restores the last opening URL and gives the
 * WebCrawler include and exclude lists read from text files. Clicking start runs CrawlURL on the
 * UI thread, and the crawler's events then drive the form: queued links are added to a tree,
 * finished pages turn green or red, and each new page is checked and indexed through DataServices.
 * Closing saves the current URL and disposes both objects.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using WebWagon;
using Charlotte;

namespace C
{
	/// <summary>
	/// Web Crawler
	/// </summary>
	public class frmMain : System.Windows.Forms.Form
	{
		internal System.Windows.Forms.ProgressBar pbLoadProgress;
		internal System.Windows.Forms.StatusBar stsFooter;
		internal System.Windows.Forms.StatusBarPanel StatusBarPanel1;
		internal System.Windows.Forms.StatusBarPanel StatusBarPanel2;
		internal System.Windows.Forms.Button btnStartIndexing;
		internal System.Windows.Forms.TextBox txtText;
		internal System.Windows.Forms.TextBox txtOpeningURL;
		internal System.Windows.Forms.TreeView tvProgress;
		internal System.Windows.Forms.Label lblOpeningURL;

		private System.ComponentModel.Container components = null;

        // This define the web crawler object that will control the scanning
		private WebCrawler m_wcSpider = new WebCrawler();

        // This define the database object that will support the content indexing
        private DataServices m_dsWebLex = new DataServices();

		// These contain the spacing between the controls and the form borders
		// It's calculated in the form resize event
		private float m_sngTVWidthDiff = 0f;
		private float m_sngTVHeightDiff = 0f;
		private float m_sngTextLeftDiff = 0f;
		private float m_sngTextWidthDiff = 0f;
		private float m_sngTextHeightDiff = 0f; 
		private float m_sngBtnTopDiff = 0f;
		private float m_sngPBTopDiff = 0f; 
		private float m_sngPBLeftDiff = 0f;

        // A boolean to control the resize function so that it only calculates offsets once
		private bool bBeenHere = false;
		
		public frmMain()
		{
			InitializeComponent();

            // Tell the web crawler object what functions to invoke for each event
			m_wcSpider.LoadProgress += new WebCrawler.LoadProgressHandler(m_wcSpider_Load_Progress);
			m_wcSpider.LoadStatus += new WebCrawler.LoadStatusHandler(m_wcSpider_LoadStatus);
			m_wcSpider.NewPage += new WebCrawler.NewPageHandler(m_wcSpider_NewPage);
			m_wcSpider.PageComplete += new WebCrawler.PageCompleteHandler(m_wcSpider_PageComplete);
			m_wcSpider.Queuing += new WebCrawler.QueuingHandler(m_wcSpider_Queueing);
		}

        protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		private void InitializeComponent()
		{
            this.pbLoadProgress = new System.Windows.Forms.ProgressBar();
            this.stsFooter = new System.Windows.Forms.StatusBar();
            this.StatusBarPanel1 = new System.Windows.Forms.StatusBarPanel();
            this.StatusBarPanel2 = new System.Windows.Forms.StatusBarPanel();
            this.btnStartIndexing = new System.Windows.Forms.Button();
            this.txtText = new System.Windows.Forms.TextBox();
            this.txtOpeningURL = new System.Windows.Forms.TextBox();
            this.tvProgress = new System.Windows.Forms.TreeView();
            this.lblOpeningURL = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.StatusBarPanel1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.StatusBarPanel2)).BeginInit();
            this.SuspendLayout();
            // 
            // pbLoadProgress
            // 
            this.pbLoadProgress.Location = new System.Drawing.Point(843, 590);
            this.pbLoadProgress.Name = "pbLoadProgress";
            this.pbLoadProgress.Size = new System.Drawing.Size(88, 11);
            this.pbLoadProgress.TabIndex = 17;
            // 
            // stsFooter
            // 
            this.stsFooter.Location = new System.Drawing.Point(0, 584);
            this.stsFooter.Name = "stsFooter";
            this.stsFooter.Panels.AddRange(new System.Windows.Forms.StatusBarPanel[] {
            this.StatusBarPanel1,
            this.StatusBarPanel2});
            this.stsFooter.ShowPanels = true;
            this.stsFooter.Size = new System.Drawing.Size(952, 22);
            this.stsFooter.TabIndex = 18;
            // 
            // StatusBarPanel1
            // 
            this.StatusBarPanel1.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring;
            this.StatusBarPanel1.Width = 836;
            // 
            // btnStartIndexing
            // 
            this.btnStartIndexing.Location = new System.Drawing.Point(16, 544);
            this.btnStartIndexing.Name = "btnStartIndexing";
            this.btnStartIndexing.Size = new System.Drawing.Size(96, 32);
            this.btnStartIndexing.TabIndex = 16;
            this.btnStartIndexing.Text = "&Start Indexing";
            this.btnStartIndexing.Click += new System.EventHandler(this.btnStartIndexing_Click);
            // 
            // txtText
            // 
            this.txtText.Location = new System.Drawing.Point(496, 40);
            this.txtText.Multiline = true;
            this.txtText.Name = "txtText";
            this.txtText.Size = new System.Drawing.Size(448, 496);
            this.txtText.TabIndex = 15;
            this.txtText.Text = "";
            // 
            // txtOpeningURL
            // 
            this.txtOpeningURL.Location = new System.Drawing.Point(88, 8);
            this.txtOpeningURL.Name = "txtOpeningURL";
            this.txtOpeningURL.Size = new System.Drawing.Size(400, 20);
            this.txtOpeningURL.TabIndex = 14;
            this.txtOpeningURL.Text = "http://www.bbc.co.uk";
            // 
            // tvProgress
            // 
            this.tvProgress.ImageIndex = -1;
            this.tvProgress.Location = new System.Drawing.Point(8, 40);
            this.tvProgress.Name = "tvProgress";
            this.tvProgress.SelectedImageIndex = -1;
            this.tvProgress.Size = new System.Drawing.Size(480, 496);
            this.tvProgress.TabIndex = 13;
            // 
            // lblOpeningURL
            // 
            this.lblOpeningURL.AutoSize = true;
            this.lblOpeningURL.Location = new System.Drawing.Point(8, 11);
            this.lblOpeningURL.Name = "lblOpeningURL";
            this.lblOpeningURL.Size = new System.Drawing.Size(76, 13);
            this.lblOpeningURL.TabIndex = 12;
            this.lblOpeningURL.Text = "Opening URL:";
            // 
            // frmMain
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.ClientSize = new System.Drawing.Size(952, 606);
            this.Controls.AddRange(new System.Windows.Forms.Control[] {
            this.pbLoadProgress,
            this.stsFooter,
            this.btnStartIndexing,
            this.txtText,
            this.txtOpeningURL,
            this.tvProgress,
            this.lblOpeningURL});
            this.Name = "frmMain";
            this.Text = "WebLex – Web Indexer";
            this.Resize += new System.EventHandler(this.frmMain_Resize);
            this.Closing += new System.ComponentModel.CancelEventHandler(this.frmMain_Closing);
            this.Load += new System.EventHandler(this.frmMain_Load);
            this.Closed += new System.EventHandler(this.frmMain_Closed);
            ((System.ComponentModel.ISupportInitialize)(this.StatusBarPanel1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.StatusBarPanel2)).EndInit();
            this.ResumeLayout(false);

		}


		[STAThread]
		static void Main() 
		{
			Application.Run(new frmMain());
		}

		private void SetResizeVars()
		{
			// Show brings the form to its displayed size before the offsets are measured. The tree
			// view works from the left half of the width and the text box from the right half. For
			// example, with Width 960, txtText.Left 496 gives a left offset of 16, and a later
			// Width of 1200 puts the text box at 616.
			Show();

			// Calculate offsets between controls and borders of form
			m_sngTVWidthDiff = (Width / 2) - tvProgress.Width;
			m_sngTVHeightDiff = Height - tvProgress.Height;
			m_sngTextWidthDiff = (Width / 2) - txtText.Width;
			m_sngTextLeftDiff = txtText.Left - (Width / 2);
			m_sngTextHeightDiff = Height - txtText.Height;
			m_sngBtnTopDiff = Height - btnStartIndexing.Top;
			m_sngPBTopDiff = Height - pbLoadProgress.Top;
			m_sngPBLeftDiff = Width - pbLoadProgress.Left;
		}

		private void frmMain_Load(object sender, System.EventArgs e)
		{
			// Connected is false when the constructor could not open the connection, so crawling
			// stays blocked until the next start.
			if ((!m_dsWebLex.Connected))
				btnStartIndexing.Enabled = false;
			else
			{
				// Reads the value that frmMain_Closing saves under this form's name and the text
				// box's name.
				txtOpeningURL.Text = m_dsWebLex.GetSetting(System.Windows.Forms.Application.ProductName, this.Name, txtOpeningURL.Name, "http://www.bbc.co.uk");

				//Load includes and excludes
				string strIncludes, strExcludes;
				strIncludes = System.Windows.Forms.Application.StartupPath + @"\Includes.txt";
				strExcludes = System.Windows.Forms.Application.StartupPath + @"\Excludes.txt";    
					
				// A missing file gives an empty array, so the crawler gets an empty list rather
				// than null.
				m_wcSpider.SetIncludes(LoadArrayFromFile(strIncludes));
				m_wcSpider.SetExcludes(LoadArrayFromFile(strExcludes));
			}
		}

		/// <summary>
		/// Returns the node whose text equals the URL anywhere in the tree, or adds a new blue root
		/// node for it.
		/// </summary>
		private TreeNode SetParentNode(TreeView tvSet, string strURL)
		{
			TreeNode tnParent;
			tnParent = FindNodeByValue(tvSet, strURL);

			if (tnParent == null)
			{
				// Not found
				tnParent = tvSet.Nodes.Add(strURL);
				tnParent.ForeColor = Color.Blue;
			}

			return tnParent;
		}

		/// <summary>
		/// Depth-first search over all levels; the first match in node order wins, so a URL that
		/// appears twice resolves to its earliest node.
		/// </summary>
		private TreeNode FindNodeByValue(TreeView tvParent, string strValue)
		{
			foreach (TreeNode tn in tvParent.Nodes)
			{
				if (tn.Text == strValue)
					return tn;
				else
				{
					TreeNode tnTemp = FindNodeByValue(tn, strValue);
					if (tnTemp != null) return tnTemp;
				}
			}

			return null;
		}

		private TreeNode FindNodeByValue(TreeNode nodParent, string strValue)
		{
			foreach (TreeNode tn in nodParent.Nodes)
			{
				if (tn.Text == strValue)
					return tn;
				else
				{
					TreeNode tnTemp = FindNodeByValue(tn, strValue);
					if (tnTemp != null)	return tnTemp;
				}
			}

			return null;
		}

		private void m_wcSpider_LoadStatus(string URL, string Description)
		{
			try
			{
				stsFooter.Panels[0].Text = Description + " " + URL;
			}
			catch
			{}
		}

		/// <summary>
		/// When Level exceeds the crawler's MaxLevel, the links are added as root nodes instead of
		/// under the page's node.
		/// </summary>
		private void m_wcSpider_Queueing(string URL, int Level, string[] HRefs)
		{
			try
			{
				TreeNode tnParent;

				if (Level > m_wcSpider.MaxLevel)
					tnParent = null;
				else
					tnParent = SetParentNode(tvProgress, URL);

				for (int intLoopIt = 0; intLoopIt < HRefs.Length; intLoopIt++)
				{
					TreeNode tnNew;
					if (tnParent == null)
						tnNew = tvProgress.Nodes.Add(HRefs[intLoopIt]);
					else
						tnNew = tnParent.Nodes.Add(HRefs[intLoopIt]);

					tnNew.ForeColor = Color.Blue;
				}
			}
			catch
			{}
		}

		/// <summary>
		/// ReturnCode 0 turns the page's node green and any other code turns it red. The URL is
		/// also copied into the opening URL box, which Closing saves.
		/// </summary>
		private void m_wcSpider_PageComplete(string URL, int ReturnCode)
		{
			try
			{
				TreeNode tnCurNode;
				tnCurNode = FindNodeByValue(tvProgress, URL);
				if (tnCurNode != null)
					if (ReturnCode == 0)
						tnCurNode.ForeColor = Color.Green;
					else
						tnCurNode.ForeColor = Color.Red;

				txtOpeningURL.Text = URL;
			}
			catch 
			{}
		}

		/// <summary>
		/// If WasIndexed reports the URL and last-modified date as already indexed, NoFollow is set
		/// and the page is not indexed again. A page flagged NoIndex is shown but not indexed. Any
		/// exception is swallowed, including a LastModified that DateTime.Parse cannot read, and
		/// the page is then neither indexed nor marked NoFollow here.
		/// </summary>
		private void m_wcSpider_NewPage(string URL, Charlotte.HTMLPage Page, int Level, ref bool NoFollow)
		{
			try
			{
				txtText.Text = Page.Text;

				//Index this page
				if (m_dsWebLex.WasIndexed(URL, DateTime.Parse(Page.LastModified)) == true)
                    NoFollow = true;
                else
                {
                    if (Page.NoIndex == false)
                    {
                        stsFooter.Panels[0].Text = "Indexing: " + URL;
                        m_dsWebLex.IndexContent(Page.Title, Page.URL, Page.Text);
                    }
                }
			}
			catch 
			{}
		}

		private void m_wcSpider_Load_Progress(string URL, long Maximum, long Value)
		{
			try
			{
				int intMax = (int)Maximum;
				int intValue = (int)Value;

				// Negative values or a finished load empty the bar: Maximum 500 with Value 500
				// shows 0 of 0.
				if ((intMax < 0 | intValue < 0 | intMax == intValue))
				{
					intMax = 0;
					intValue = 0;
				}

				// Maximum is set before Value, so the new Value is checked against the new range.
				pbLoadProgress.Value = 0;
				pbLoadProgress.Maximum = intMax;
				pbLoadProgress.Minimum = 0;
				pbLoadProgress.Value = intValue;
			}
			catch
			{
			}

			// Outside the try, so on every progress event the window repaints and takes input
			// while the crawl runs on the UI thread.
			System.Windows.Forms.Application.DoEvents();

		}

		private void frmMain_Closed(object sender, EventArgs e)
		{
            //Exit Application
            System.Windows.Forms.Application.Exit();
		}

		private void btnStartIndexing_Click(object sender, EventArgs e)
		{
			//Disable the button to start with
			Cursor.Current = Cursors.AppStarting;
			btnStartIndexing.Enabled = false;
		
			// CrawlURL returns only when the crawl ends, and the button is not enabled again, so
			// one crawl runs per program start.
			m_wcSpider.CrawlURL(txtOpeningURL.Text);

			Cursor.Current = Cursors.Default;
			MessageBox.Show("Done");
		}	
		
		private string[] LoadArrayFromFile(string strFileName)
		{
            if (!System.IO.File.Exists(strFileName)) return new string[0];
            return System.IO.File.ReadAllLines(strFileName);
		}

		/// <summary>
		/// The first resize measures the offsets; every resize then keeps those distances from the
		/// form's edges and its centre line.
		/// </summary>
		private void frmMain_Resize(object sender, EventArgs e)
		{
			// Set up the offsets if they're not set already
			if (!bBeenHere)
			{
				bBeenHere = true;
				SetResizeVars();
			}

			// Move the stuff around on the screen
			tvProgress.Width = (Width / 2) - (System.Int32)m_sngTVWidthDiff;
			tvProgress.Height = (Height - (System.Int32)m_sngTVHeightDiff);
			txtText.Left = (Width / 2) + (System.Int32)m_sngTextLeftDiff;
			txtText.Width = (Width / 2) - (System.Int32)m_sngTextWidthDiff;
			txtText.Height = (Height - (System.Int32)m_sngTextHeightDiff);
			btnStartIndexing.Top = (Height - (System.Int32)m_sngBtnTopDiff);
			pbLoadProgress.Top = (Height - (System.Int32)m_sngPBTopDiff);
			pbLoadProgress.Left = (Width - (System.Int32)m_sngPBLeftDiff);

		}

		private void frmMain_Closing(System.Object sender, System.ComponentModel.CancelEventArgs e)
		{
			//Save the last path to be used
			m_dsWebLex.SaveSetting(System.Windows.Forms.Application.ProductName, this.Name, txtOpeningURL.Name, txtOpeningURL.Text);
			// Runs after the URL is saved; DataServices.Dispose closes the shared connection.
			m_wcSpider.Dispose();
			m_dsWebLex.Dispose();
		}

	}
}
