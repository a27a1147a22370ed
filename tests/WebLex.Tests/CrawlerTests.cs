/*
 * xUnit tests that serve a fixed set of pages from an HttpListener on a random local port and
 * crawl them. One test drives frmMain through reflection. It seeds the form's registry settings,
 * loads it, crawls with an include pattern, and checks the events and the tree and text shown. It
 * then closes the form and checks the saved opening URL and what DataServices reports as indexed
 * through the database on port 14330. The other test uses a bare WebCrawler with an exclude
 * pattern and checks the order of events, including a 404 and a nofollow page.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using C;
using Microsoft.Win32;
using WebWagon;
using Xunit;

namespace WebLex.Tests
{
    /// <summary>
    /// WebLex's crawl against a small site served on 127.0.0.1 and the SQL Server stand-in.
    /// </summary>
    public class CrawlerTests : IDisposable
    {
        private readonly HttpListener m_site = new HttpListener();
        private readonly string m_strRoot;
        /// <summary>
        /// Keyed by absolute path; any other path gets an empty 404. /robots carries a noindex,
        /// nofollow meta tag, so /hidden is never reached.
        /// </summary>
        private readonly Dictionary<string, string> m_pages = new Dictionary<string, string>
        {
            ["/"] = "<html><head><title>Home</title></head><body>Welcome <a href='/news'>news</a> <a href='/private/x'>x</a> <a href='/missing'>gone</a> <a href='/robots'>robots</a></body></html>",
            ["/news"] = "<html><head><title>News</title><style>p {}</style></head><body><p>Today&amp;tomorrow</p><a href='/news/old'>older</a></body></html>",
            ["/news/old"] = "<html><head><title>Old news</title><script>var a = 1;</script></head><body>Archive <a href='/news/older'>more</a></body></html>",
            ["/news/older"] = "<html><body>Oldest</body></html>",
            ["/private/x"] = "<html><body>Private</body></html>",
            ["/robots"] = "<html><head><meta name='robots' content='noindex, nofollow'></head><body><a href='/hidden'>hidden</a></body></html>",
            ["/hidden"] = "<html><body>Hidden</body></html>",
        };

        public CrawlerTests()
        {
            // Next(1000) gives a port from 18000 to 18999. If the port is already taken, Start
            // throws and the test fails in its constructor.
            int intPort = 18000 + new Random().Next(1000);
            m_strRoot = "http://127.0.0.1:" + intPort;
            m_site.Prefixes.Add(m_strRoot + "/");
            m_site.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            m_site.Close();
        }

        private void Serve()
        {
            while (m_site.IsListening)
            {
                HttpListenerContext context;
                // GetContext throws once Dispose closes the listener, and returning here ends the
                // background thread.
                try { context = m_site.GetContext(); }
                catch (Exception) { return; }
                string strPage;
                byte[] body = new byte[0];
                if (m_pages.TryGetValue(context.Request.Url.AbsolutePath, out strPage))
                    body = Encoding.UTF8.GetBytes(strPage);
                else
                    context.Response.StatusCode = 404;
                // The content type is set even for a 404, whose body is empty.
                context.Response.ContentType = "text/html; charset=utf-8";
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            }
        }

        /// <summary>Everything that a crawl raises, in order, as "Event URL".</summary>
        private static List<string> Record(WebCrawler crawler)
        {
            List<string> events = new List<string>();
            crawler.Queuing += (url, level, hrefs) => events.Add("Queuing " + url + " " + string.Join(",", hrefs));
            // NewPage has a ref parameter, so this lambda must give every parameter type
            // explicitly.
            crawler.NewPage += (string url, Charlotte.HTMLPage page, int level, ref bool noFollow) => events.Add("NewPage " + url + (page.NoIndex ? " noindex" : ""));
            crawler.PageComplete += (url, code) => events.Add("PageComplete " + url + " " + code);
            return events;
        }

        private static object Call(frmMain form, string strMethod, params object[] args)
        {
            // Reaches frmMain's non-public instance members. A renamed method makes GetMethod
            // return null, and the call then throws NullReferenceException.
            return typeof(frmMain).GetMethod(strMethod, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, args);
        }

        [Fact]
        public void Form_LoadsItsSettings_IndexesThreeLinkedPages_AndSavesTheLastPageOnClosing()
        {
            const string strSettings = @"Software\VB and VBA Program Settings\WebLex\";
            // The form reads its connection string and opening URL from these registry keys, so
            // the values set here point it at the test site and the local database.
            Registry.CurrentUser.CreateSubKey(strSettings + "Connection").SetValue("String", "Data Source=127.0.0.1,14330;User ID=weblex;Password=weblex;Encrypt=false");
            Registry.CurrentUser.CreateSubKey(strSettings + "frmMain").SetValue("txtOpeningURL", m_strRoot + "/");
            string strIncludes = Path.GetTempFileName();
            // With the include "/news", only /news is queued from the home page, while /private/x,
            // /missing and /robots are left out.
            File.WriteAllText(strIncludes, "/news\n");
            // WasIndexed is later asked about content dated a second before the test began, so
            // pages stored during the test count as indexed.
            DateTime dtStart = DateTime.Now.AddSeconds(-1);

            using (frmMain form = new frmMain())
            {
                Call(form, "frmMain_Load", form, EventArgs.Empty);
                Assert.True(form.btnStartIndexing.Enabled);
                WebCrawler crawler = (WebCrawler)typeof(frmMain).GetField("m_wcSpider", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
                crawler.SetIncludes((string[])Call(form, "LoadArrayFromFile", strIncludes));
                File.Delete(strIncludes);
                List<string> events = Record(crawler);
                crawler.CrawlURL(form.txtOpeningURL.Text);

                // /news/old is two links from the opening page and raises no Queuing, so
                // /news/older is never fetched, as the WasIndexed check further down also expects.
                Assert.Equal(new[] {
                    "NewPage " + m_strRoot + "/",
                    "Queuing " + m_strRoot + "/ " + m_strRoot + "/news",
                    "PageComplete " + m_strRoot + "/ 0",
                    "NewPage " + m_strRoot + "/news",
                    "Queuing " + m_strRoot + "/news " + m_strRoot + "/news/old",
                    "PageComplete " + m_strRoot + "/news 0",
                    "NewPage " + m_strRoot + "/news/old",
                    "PageComplete " + m_strRoot + "/news/old 0" }, events);
                Assert.Equal(System.Drawing.Color.Green, Find(form.tvProgress.Nodes, m_strRoot + "/news/old").ForeColor);
                // The text box shows the last page's text: title, body words and link text joined
                // by single spaces, with the script contents removed.
                Assert.Equal("Old news Archive more", form.txtText.Text);
                Call(form, "frmMain_Closing", form, new CancelEventArgs());
            }

            // Closing the form saved the last page crawled as the next opening URL.
            Assert.Equal(m_strRoot + "/news/old", Registry.CurrentUser.OpenSubKey(strSettings + "frmMain").GetValue("txtOpeningURL"));
            DataServices data = new DataServices();
            Assert.True(data.WasIndexed(m_strRoot + "/news", dtStart));
            Assert.False(data.WasIndexed(m_strRoot + "/news/older", dtStart));

            // A page of 8000 characters or more is sent in chunks, also when it ends in a space.
            string strLong = new StringBuilder().Insert(0, "word ", 3300).ToString();
            data.IndexContent("Long", m_strRoot + "/long", strLong);
            Assert.True(data.WasIndexed(m_strRoot + "/long", dtStart));
        }

        [Fact]
        public void Crawl_LeavesOutExcludedLinksAndThoseOfNofollowPages_AndReportsMissingPages()
        {
            WebCrawler crawler = new WebCrawler();
            List<string> events = Record(crawler);
            crawler.SetExcludes(new[] { "/private" });
            crawler.CrawlURL(m_strRoot + "/");

            // Queuing lists new links in page order, and pages complete in queue order, so all
            // level-1 pages come before /news/old. /missing gets no NewPage, only PageComplete
            // with 404. /robots is reported as noindex and raises no Queuing because of its
            // nofollow.
            Assert.Equal(new[] {
                "NewPage " + m_strRoot + "/",
                "Queuing " + m_strRoot + "/ " + m_strRoot + "/news," + m_strRoot + "/missing," + m_strRoot + "/robots",
                "PageComplete " + m_strRoot + "/ 0",
                "NewPage " + m_strRoot + "/news",
                "Queuing " + m_strRoot + "/news " + m_strRoot + "/news/old",
                "PageComplete " + m_strRoot + "/news 0",
                "PageComplete " + m_strRoot + "/missing 404",
                "NewPage " + m_strRoot + "/robots noindex",
                "PageComplete " + m_strRoot + "/robots 0",
                "NewPage " + m_strRoot + "/news/old",
                "PageComplete " + m_strRoot + "/news/old 0" }, events);
        }

        /// <summary>
        /// Searches depth-first and returns the first node whose text matches, or null when none
        /// does.
        /// </summary>
        private static TreeNode Find(TreeNodeCollection nodes, string strText)
        {
            foreach (TreeNode node in nodes)
            {
                if (node.Text == strText) return node;
                TreeNode found = Find(node.Nodes, strText);
                if (found != null) return found;
            }
            return null;
        }
    }
}
