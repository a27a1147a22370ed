/*
 * Crawls breadth-first. CrawlURL takes URLs from a queue, Load fetches each one over HTTP and
 * parses it into an HTMLPage, and links that pass the include and exclude patterns and were not
 * seen before are queued one level deeper. Events report loading, each parsed page, the links
 * queued from it and a return code per page, all on the thread that called CrawlURL. Dispose only
 * sets a flag, which ends the loop before the next page is taken.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Charlotte;

namespace WebWagon
{
	/// <summary>
	/// Crawls from an opening URL on the caller's thread, raising an event at each step.
	/// </summary>
	public class WebCrawler
	{
		public delegate void LoadProgressHandler(string URL, long Maximum, long Value);
		public delegate void LoadStatusHandler(string URL, string Description);
		/// <summary>
		/// The handler gets NoFollow set to the page's robots nofollow flag and may change it
		/// through ref to stop or allow queuing of that page's links.
		/// </summary>
		public delegate void NewPageHandler(string URL, HTMLPage Page, int Level, ref bool NoFollow);
		public delegate void PageCompleteHandler(string URL, int ReturnCode);
		public delegate void QueuingHandler(string URL, int Level, string[] HRefs);

		public event LoadProgressHandler LoadProgress;
		public event LoadStatusHandler LoadStatus;
		public event NewPageHandler NewPage;
		public event PageCompleteHandler PageComplete;
		public event QueuingHandler Queuing;

		/// <summary>
		/// The opening page is level 0; links are followed from pages below this level.
		/// </summary>
		public int MaxLevel = 2;

		private string[] m_strIncludes = new string[0];
		private string[] m_strExcludes = new string[0];
		/// <summary>
		/// Once Dispose sets this it stays set, so a later CrawlURL call returns without loading
		/// anything.
		/// </summary>
		private bool m_bStopped = false;

		public void SetIncludes(string[] strIncludes)
		{
			m_strIncludes = Patterns(strIncludes);
		}

		public void SetExcludes(string[] strExcludes)
		{
			m_strExcludes = Patterns(strExcludes);
		}

		private static string[] Patterns(string[] strLines)
		{
			// Each line is trimmed and blank ones are dropped, so a file of empty lines gives no
			// patterns. Elements must not be null, since Trim is called on each.
			return Array.FindAll(Array.ConvertAll(strLines, s => s.Trim()), s => s != "");
		}

		/// <summary>
		/// Pages are crawled in the order they are queued, each one once.
		/// </summary>
		public void CrawlURL(string strURL)
		{
			Queue<KeyValuePair<string, int>> queue = new Queue<KeyValuePair<string, int>>();
			// seen holds every URL ever queued, including the opening one, so a page linked from
			// several pages is fetched once. It compares exact strings, so URLs that differ only
			// in case count as separate.
			HashSet<string> seen = new HashSet<string>();
			queue.Enqueue(new KeyValuePair<string, int>(strURL, 0));
			seen.Add(strURL);

			while (queue.Count > 0 && !m_bStopped)
			{
				KeyValuePair<string, int> item = queue.Dequeue();
				string strPageURL = item.Key;
				int intLevel = item.Value;
				int intReturnCode = 0;
				try
				{
					HTMLPage page = Load(strPageURL);
					bool bNoFollow = page.NoFollow;
					if (NewPage != null) NewPage(strPageURL, page, intLevel, ref bNoFollow);

					// A page at MaxLevel is loaded and reported, but its links are not queued.
					// With MaxLevel 2, the opening page's grandchildren are the deepest pages
					// fetched.
					if (!bNoFollow && intLevel < MaxLevel)
					{
						List<string> hrefs = new List<string>();
						// seen.Add runs only for wanted links and returns false for a repeat, so
						// each URL enters the queue at most once.
						foreach (string strLink in page.Links)
							if (Wanted(strLink) && seen.Add(strLink))
							{
								hrefs.Add(strLink);
								queue.Enqueue(new KeyValuePair<string, int>(strLink, intLevel + 1));
							}
						// Queuing is raised only when this page added at least one new link.
						if (hrefs.Count > 0 && Queuing != null) Queuing(strPageURL, intLevel, hrefs.ToArray());
					}
				}
				catch (WebException ex)
				{
					// An HTTP error status arrives as a WebException carrying a response, giving a
					// code such as 404. A failure with no response, such as a refused connection,
					// gives -1.
					HttpWebResponse response = ex.Response as HttpWebResponse;
					intReturnCode = response != null ? (int)response.StatusCode : -1;
				}
				catch (Exception)
				{
					intReturnCode = -1;
				}
				// Raised for every dequeued page, with 0 after success. Exceptions thrown by
				// NewPage or Queuing handlers are caught above and reported as -1.
				if (PageComplete != null) PageComplete(strPageURL, intReturnCode);
			}
		}

		public void Dispose()
		{
			m_bStopped = true;
		}

		private bool Wanted(string strURL)
		{
			// With no includes, every URL starts out wanted; otherwise it needs at least one
			// include substring. Any exclude substring removes it, and all comparisons ignore
			// case. With includes {"/news"} and excludes {"/old"}, ".../news" is wanted and
			// ".../news/old" is not.
			bool bIncluded = m_strIncludes.Length == 0;
			foreach (string strInclude in m_strIncludes)
				bIncluded |= strURL.IndexOf(strInclude, StringComparison.OrdinalIgnoreCase) >= 0;
			foreach (string strExclude in m_strExcludes)
				bIncluded &= strURL.IndexOf(strExclude, StringComparison.OrdinalIgnoreCase) < 0;
			return bIncluded;
		}

		private HTMLPage Load(string strURL)
		{
			if (LoadStatus != null) LoadStatus(strURL, "Loading");
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(strURL);
			request.UserAgent = "WebLex";
			using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
			using (Stream stream = response.GetResponseStream())
			{
				MemoryStream content = new MemoryStream();
				byte[] buffer = new byte[8192];
				int intRead;
				while ((intRead = stream.Read(buffer, 0, buffer.Length)) > 0)
				{
					content.Write(buffer, 0, intRead);
					// ContentLength is -1 when the server sends no length, so the Maximum a
					// handler receives can be -1.
					if (LoadProgress != null) LoadProgress(strURL, response.ContentLength, content.Length);
				}
				Encoding encoding = Encoding.UTF8;
				// An empty or unrecognised charset leaves UTF-8 in place, because the
				// ArgumentException from GetEncoding is swallowed.
				try { if (response.CharacterSet != "") encoding = Encoding.GetEncoding(response.CharacterSet); }
				catch (ArgumentException) { }
				return new HTMLPage(strURL, encoding.GetString(content.ToArray()), response.Headers["Last-Modified"]);
			}
		}
	}
}
