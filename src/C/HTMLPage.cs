/*
 * Turns a fetched HTML string into fields using regular expressions: the decoded title, robots
 * flags from meta tags, absolute http and https links, and the visible text. All the work happens
 * in the constructor. Attributes pulls name/value pairs out of one tag for both the meta scan and
 * the anchor scan.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Text.RegularExpressions;

namespace Charlotte
{
	/// <summary>
	/// A loaded HTML page: its title, its text without markup, its links and its robots settings.
	/// </summary>
	public class HTMLPage
	{
		public string URL;
		public string Title = "";
		public string Text;
		public string LastModified;
		public bool NoIndex;
		public bool NoFollow;
		public string[] Links;

		/// <summary>
		/// Groups 2, 3 and 4 capture a double-quoted, single-quoted and unquoted value, and only
		/// one of them matches, so Attributes can simply join all three.
		/// </summary>
		private static readonly Regex s_regAttribute = new Regex(@"([\w-]+)\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))");

		/// <summary>
		/// LastModified is the Last-Modified header, or the time of loading when there is none.
		/// </summary>
		public HTMLPage(string strURL, string strHTML, string strLastModified)
		{
			URL = strURL;
			// The fallback uses the "R" (RFC 1123) format in UTC, so it has the same form as an
			// HTTP Last-Modified header.
			LastModified = string.IsNullOrEmpty(strLastModified) ? DateTime.UtcNow.ToString("R") : strLastModified;

			Match matchTitle = Regex.Match(strHTML, @"<title[^>]*>(.*?)</title>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
			if (matchTitle.Success) Title = WebUtility.HtmlDecode(matchTitle.Groups[1].Value).Trim();

			foreach (Match matchMeta in Regex.Matches(strHTML, @"<meta\b[^>]*>", RegexOptions.IgnoreCase))
			{
				Dictionary<string, string> attributes = Attributes(matchMeta.Value);
				if (attributes.ContainsKey("name") && attributes["name"].ToLower() == "robots" && attributes.ContainsKey("content"))
				{
					string strContent = attributes["content"].ToLower();
					// The flags are OR-ed, so several robots meta tags add up and a later tag can
					// never clear an earlier one.
					NoIndex |= strContent.Contains("noindex");
					NoFollow |= strContent.Contains("nofollow");
				}
			}

			List<string> links = new List<string>();
			// new Uri throws for a relative or malformed strURL, so the constructor fails before
			// any link is read.
			Uri uriBase = new Uri(strURL);
			foreach (Match matchLink in Regex.Matches(strHTML, @"<a\b[^>]*>", RegexOptions.IgnoreCase))
			{
				Dictionary<string, string> attributes = Attributes(matchLink.Value);
				Uri uriLink;
				// Relative hrefs resolve against the page URL, and GetLeftPart(Query) drops the
				// fragment, so "/a#top" and "/a" give the same link. Duplicates stay in the list.
				if (attributes.ContainsKey("href") && Uri.TryCreate(uriBase, WebUtility.HtmlDecode(attributes["href"]), out uriLink)
					&& (uriLink.Scheme == Uri.UriSchemeHttp || uriLink.Scheme == Uri.UriSchemeHttps))
					links.Add(uriLink.GetLeftPart(UriPartial.Query));
			}
			Links = links.ToArray();

			// Script, style and comment blocks are removed together with their contents, because
			// stripping only the tags would leave their code in Text.
			string strText = Regex.Replace(strHTML, @"<(script|style)\b.*?</\1\s*>|<!--.*?-->", " ", RegexOptions.IgnoreCase | RegexOptions.Singleline);
			strText = Regex.Replace(strText, @"<[^>]*>", " ");
			Text = Regex.Replace(WebUtility.HtmlDecode(strText), @"\s+", " ").Trim();
		}

		private static Dictionary<string, string> Attributes(string strTag)
		{
			Dictionary<string, string> attributes = new Dictionary<string, string>();
			// Names are lowercased and values keep their case. A name that appears twice keeps its
			// last value.
			foreach (Match matchAttribute in s_regAttribute.Matches(strTag))
				attributes[matchAttribute.Groups[1].Value.ToLower()] = matchAttribute.Groups[2].Value + matchAttribute.Groups[3].Value + matchAttribute.Groups[4].Value;
			return attributes;
		}
	}
}
