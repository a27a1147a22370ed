/*
 * Wraps one SQL Server connection that a crawler uses to check and store indexed page text through
 * stored procedures. The constructor reads the connection string from a per-user registry setting.
 * If the stored value still contains '?' characters, it prompts for a new one with frmInputBox,
 * and then it opens the connection. WasIndexed and IndexContent run stored procedures on that
 * shared open connection, so both depend on the constructor having opened it, and Connected
 * reports whether it did. IndexContent cuts long text into pieces under 8000 characters at spaces
 * and passes each one to IndexWords, which strips punctuation before calling the procedure.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text.RegularExpressions;
using Microsoft.Win32;


namespace C
{
	/// <summary>
	/// Summary description for DataServices.
	/// </summary>
	public class DataServices
	{
        /// <summary>
        /// Shared by every command this class builds; it stays open from the constructor until
        /// Dispose closes it.
        /// </summary>
        private SqlConnection m_cn = new SqlConnection();

		public DataServices()
		{
            string strConString;
            // The default contains '?' characters, so a machine with no stored setting falls into
            // the prompt below.
            strConString = GetSetting(System.Windows.Forms.Application.ProductName, "Connection", "String", "????????");
            if (strConString.IndexOfAny("?".ToCharArray()) >= 0)
            {
                using (frmInputBox objInput = new frmInputBox())
                    strConString = objInput.InputBox("Connection string?", "Connection String", strConString);
                // A cancelled prompt returns an empty string, which is not saved; the connection
                // attempt below still runs with whatever string came back.
                if (strConString != "") SaveSetting(System.Windows.Forms.Application.ProductName, "Connection", "String", strConString);
            }
            try
            {
                this.m_cn.ConnectionString = strConString;
			    this.m_cn.Open();
            }
            catch
            {
                // On failure the connection stays closed, so Connected returns false. A template
                // string containing '?' characters is written back, so the next start prompts
                // again.
                System.Windows.Forms.MessageBox.Show("Connection string appears to be invalid");
                SaveSetting(System.Windows.Forms.Application.ProductName, "Connection", "String", "data source=????????\\VSDOTNET;initial catalog=dbWebLex;integrated security=SSPI;persist security info=False;workstation id=????????;packet size=4096");
            }

		}

        public void Dispose()
        {
            m_cn.Close();
        }

        public bool Connected
        {
            get{ return (m_cn.State == ConnectionState.Open); }
        }

        public bool WasIndexed(string URL, DateTime ContentDate)
        {
            // The first column of the first row is cast to bool, so the procedure must return a
            // bit value.
            SqlCommand cmdProc = new SqlCommand("WasIndexed", m_cn);
            cmdProc.CommandType = CommandType.StoredProcedure;

            // Add parameters to command, which
            // will be passed to the stored procedure
            cmdProc.Parameters.Add("@URL", URL);
            cmdProc.Parameters.Add("@ContentDate", ContentDate);

            return (bool)cmdProc.ExecuteScalar();
        }

        public void IndexContent(string strTitle, string strURL, string strContent)
        {
			bool bFirst = true;

			if (strContent.Length < 8000)
				IndexWords(strTitle, strURL, strContent, bFirst);
			else
			{
				//split up the text and break it into 8000 character sentences
				do
				{
					int intSpacePos;
					// RightToLeft makes Match return the last space within the first 8000
					// characters rather than the first.
					Regex objWhitespaces=new Regex(" ", RegexOptions.RightToLeft);
					// For example, in a 20000-character text whose last space within the first
					// 8000 characters is at index 7990, the piece sent is characters 0 to 7989 and
					// the remainder starts at 7991.
					Match matchSpace = objWhitespaces.Match(strContent, 0, 8000);
					intSpacePos = matchSpace.Index;

					// A failed match also reports index 0, so text with no space in its first 8000
					// characters lands here. The loop only runs while the text is at least 8000
					// long, so the length check below then always leaves the loop.
					if (intSpacePos == 0)
					{
						intSpacePos = strContent.Length + 1;
                        
						if (intSpacePos > 8000)
							//get out we're going to overflow
							break;
					}
                       
					IndexWords(strTitle, strURL, Left(strContent, intSpacePos), bFirst);

					bFirst = false;
                       
					// The +1 drops the space at the split point, so it starts neither piece.
					strContent = strContent.Substring(intSpacePos + 1);
				} while (strContent.Length >= 8000);
			}

			//last one to complete	
			IndexWords(strTitle, strURL, strContent, bFirst);
		}

        /// <summary>
        /// Returns false instead of throwing when stripping or the stored procedure fails;
        /// IndexContent does not read the result.
        /// </summary>
        private bool IndexWords(string strTitle, string strURL, string strContent, bool bReplaceURL)
		{
            //Remove Punctuation
            try
            {
                strContent = StripSpecialCharacters(strContent);

                //add the wordstring to a stored procedure
                SqlCommand cmdProc = new SqlCommand("Addwords", m_cn);
                cmdProc.CommandType = CommandType.StoredProcedure;

                cmdProc.Parameters.Add("@Title", strTitle);
                cmdProc.Parameters.Add("@URL", strURL);
                cmdProc.Parameters.Add("@Words", strContent);
                cmdProc.Parameters.Add("@ReplaceURL", bReplaceURL);

                cmdProc.ExecuteNonQuery();
                       
                return true;
            }
            catch
            {
                return false;
            }
		}
        
        /// <summary>
        /// Returns the first intLength characters, or the whole string when it is shorter, so a
        /// length past the end does not throw.
        /// </summary>
        private string Left(string strString, int intLength)
		{
			if (strString.Length < intLength)
				return strString;
			else
				return strString.Substring(0, intLength);
		}

        public string GetSetting(string AppName, string Section, string Key, string Default)
        {
            RegistryKey objRegistryKey;
            string strKeyValue;
            // The key is opened read-only, and when it is missing the default is returned
            // unchanged.
            objRegistryKey = Registry.CurrentUser.OpenSubKey(@"Software\VB and VBA Program Settings\" + AppName + "\\" + Section);
            strKeyValue = Default;
            if (objRegistryKey != null)
            {
                strKeyValue = (string)objRegistryKey.GetValue(Key, Default);
                objRegistryKey.Close();
            }
            return strKeyValue;
        }

        public void SaveSetting(string AppName, string Section, string Key, string Setting)
        {
            RegistryKey objRegistryKey;
            // CreateSubKey opens the key for writing, creating it and any missing parent keys
            // first.
            objRegistryKey = Registry.CurrentUser.CreateSubKey(@"Software\VB and VBA Program Settings\" + AppName + "\\" + Section);
            objRegistryKey.SetValue(Key, Setting);
            objRegistryKey.Close();
        }

        /// <summary>
        /// Patterns are regular expressions, so metacharacters are escaped. Separators become
        /// spaces so joined words stay apart, and punctuation is deleted: "don't" becomes "dont"
        /// and "a-b" becomes "a b".
        /// </summary>
        private string StripSpecialCharacters(string strContent)
		{
            string[] strSeparators = new string[20] { "\t", "\n", "\r", "&",
                "\\*", "\\+", ",", ";", "-", "\\.", "/", "{", "}", "\\|", "~", "<", ">", ":", "=", "_"};
			string[] strPunctuation = new string[14] {"!", "\"", "#", "\\$", "%", "'", "\\(", "\\)", 
                                                    "\\[", "\\]", "\\?", "@", "©", "\\^"} ;
			int intLoop;
			for (intLoop = 0; intLoop < strSeparators.Length; intLoop++)
				strContent = Regex.Replace(strContent, strSeparators[intLoop], " ");

			for (intLoop = 0; intLoop < strPunctuation.Length; intLoop++)
				strContent = Regex.Replace(strContent, strPunctuation[intLoop], "");

			return strContent;

		}
	}
}
