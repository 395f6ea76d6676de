using System;
using System.Data.SqlClient;
using System.Data;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Collections;
using System.Collections.Generic;



namespace Pelrorix.SpellChecker
{
	public class SpellChk
	{
		private string sWordListPath;
		private System.Collections.Hashtable ht;
		private System.Collections.Hashtable htKeyMap;


       /// <summary>
        /// This is the SpellChecker Constructor. 
        /// It takes a string argument that is equal to the location 
        /// of the file containing the dictionary word list.
        /// </summary>
        /// <returns>
        /// Nothing is returned
        /// </returns>
        /// <example>
        /// <code>
        /// SpellChk sp = new SpellChk("C:\\data\\WordList.txt");
        /// </code>
        /// </example>
		public SpellChk(string dirPath)
		{
             // Only the path is stored here. The file is opened and read later, by loadLexicon.
             sWordListPath = dirPath;
		}


        /// <summary>
        /// This Function loadLexicon() loads the dictionary up 
        /// to a class level hashtable called ht and it also loads the
        /// words grouped by their soundex codes into 
        /// hashtable called htKeyMap.
        /// </summary>
        /// <returns>
        /// Nothing is returned
        /// </returns>
        /// <example>
        /// <code>
        /// sp.loadLexicon();
        /// </code>
        /// </example>       
		public void loadLexicon()
		{
            try
            {
                // ASCII decoding turns any non-ASCII byte into '?', so accented words are stored
                // and keyed with '?' in place of those letters.
                StreamReader sr = new StreamReader(sWordListPath, System.Text.Encoding.ASCII);
                sr.BaseStream.Seek(0, SeekOrigin.Begin);
                // Both tables are replaced, not merged, so loading drops whatever was loaded
                // before, including a database lexicon.
                ht = new Hashtable();
                htKeyMap = new Hashtable();
                string sWord = "";
                string sKey = "";
                string sSoundexList = "";

                while (sr.Peek() > -1)
                {
                    sKey = sSoundexList = "";
                    sWord = sr.ReadLine();
                    sKey = this.getSoundexCode(sWord);

                    // Repeated lines are counted once in ht but appended again to their soundex
                    // group each time.
                    if (!ht.ContainsKey(sWord.Trim()))
                    {
                        ht.Add(sWord.Trim(), sKey);
                    }

                    if (!htKeyMap.ContainsKey(sKey))
                    {
                        // The first word in a group is stored trimmed. Later words are appended as
                        // read, and the group is kept as one comma-joined string that
                        // getFilteredSuggestions splits on commas.
                        htKeyMap.Add(sKey, sWord.Trim());
                    }
                    else
                    {
                        sSoundexList = htKeyMap[sKey].ToString();
                        sSoundexList = sSoundexList + "," + sWord;
                        htKeyMap[sKey] = sSoundexList;
                    }
                }
                sr.Close();                
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
		}

        /// <summary>
        /// This Function loadLexiconFromDatabase() loads the dictionary up 
        /// from the database to a class level hashtable called ht and it also loads the
        /// words grouped by their soundex codes into 
        /// hashtable called htKeyMap.
        /// </summary>
        public void loadLexiconFromDatabase(string dbConnectionString)
        {
            try
            {
                ht = new Hashtable();
                htKeyMap = new Hashtable();
                string sWord = "";
                string sKey = "";
                string sSoundexList = "";
                int iWordCount = 0;

                SqlConnection objConn = new SqlConnection(dbConnectionString);
                objConn.Open();

                // Ordered by WordID so that each soundex group, and therefore the suggestion
                // order, follows the table's ID order.
                string sSQL = "SELECT tbl_Dictionary.Word FROM tbl_Dictionary ORDER BY tbl_Dictionary.WordID";
                SqlCommand cmd = new SqlCommand(sSQL, objConn);

                SqlDataReader dReader;
                dReader = cmd.ExecuteReader();

                while (dReader.Read())
                {
                    // Null words are skipped so they never reach getSoundexCode.
                    if ((dReader["Word"] != DBNull.Value))
                    {
                        sSoundexList = "";
                        sKey = "";
                        sWord = Convert.ToString(dReader["Word"]);
                        sKey = this.getSoundexCode(sWord);


                        if (!ht.ContainsKey(sWord.Trim()))
                        {
                            ht.Add(sWord.Trim(), sKey);
                        }

                        if (!htKeyMap.ContainsKey(sKey))
                        {
                            htKeyMap.Add(sKey, sWord.Trim());
                        }
                        else
                        {
                            sSoundexList = htKeyMap[sKey].ToString();
                            sSoundexList = sSoundexList + "," + sWord;
                            htKeyMap[sKey] = sSoundexList;
                        }

                        iWordCount++;
                    }
                }
                dReader.Close();
                objConn.Close();
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// This Function addWordToDatabase() loads a word and its metadata into
        /// the database.
        /// </summary>
        /// <param name="dbConnectionString">This is a string containing the connection strings
        /// to the local word database</param>
        /// <param name="dictionaryWord">This is the word that is to be added to the
        /// database</param>
        /// <returns>
        /// A boolean true or false is returned depending on whether the operation was successful
        /// or not.
        /// </returns>
        /// <example>
        /// <code>
        /// true/false = sp.addWordToDatabase(dbConnectionString, "New dictionary Word");
        /// </code>
        /// </example>
        public bool addWordToDatabase(string dbConnectionString, string dictionaryWord)
        {
            bool bRetVal = true;
            try
            {
                SqlConnection objConn = new SqlConnection(dbConnectionString);
                // Deleting before inserting in one batch leaves a single row for the word, even
                // when it was already present.
                string sSQL = "DELETE FROM tbl_Dictionary WHERE tbl_Dictionary.Word = @Word";
                sSQL = sSQL + ";INSERT INTO tbl_Dictionary (tbl_Dictionary.Word) VALUES (@Word)";
                
                SqlCommand cmd = new SqlCommand();
                cmd.CommandType = CommandType.Text;
                cmd.CommandText = sSQL;
                cmd.Parameters.AddWithValue("@Word", dictionaryWord);
                cmd.Connection = objConn;
                objConn.Open();
                cmd.ExecuteNonQuery();
                objConn.Close();
                
                // Reloading rebuilds both tables from the database so that the new word can be
                // found at once. This replaces any lexicon that was loaded from the file.
                this.loadLexiconFromDatabase(dbConnectionString);
            }
            catch (Exception)
            {
                bRetVal = false;
            }
            return bRetVal;
        }

        /// <summary>
        /// This Function getWordListWordCount() 
        /// returns the number of words in the Dictionary.       
        /// </summary>
        /// <returns>
        /// A number as a string is returned
        /// </returns>
        /// <example>
        /// <code>
        /// sp.getWordListWordCount();
        /// </code>
        /// </example>
		public string getWordListWordCount()
		{
			return ht.Count.ToString();
		}

        /// <summary>
        /// This Function getSndXWordListCount() 
        /// returns the number of soundex Keys used in the Dictionary.       
        /// </summary>
        /// <returns>
        /// A number as a string is returned
        /// </returns>
        /// <example>
        /// <code>
        /// sp.getSndXWordListCount();
        /// </code>
        /// </example>
		public string getSndXWordListCount()
		{
			return htKeyMap.Count.ToString();
		}

        /// <summary>
        /// This function flushWordList() clears out The Dictionary. 
        /// You will need to call loadLexicon() to recreate these 
        /// previously cleared out word list arrays
        /// </summary>
        /// <returns>
        /// Nothing is returned
        /// </returns>
        /// <example>
        /// <code>
        /// sp.flushWordList();
        /// </code>
        /// </example>
		public void flushWordList()
		{
			// Only ht is cleared. The soundex groups in htKeyMap remain, so doSpellChk keeps
			// reporting words until flushSndXWordList is also called.
			if(ht.Count>0)
			{
				ht.Clear();
			}
		}

        /// <summary>
        /// This function flushSndXWordList() clears out the soundex Keys From the 
        /// soundex hashtable. 
        /// You will need to call loadLexicon() to recreate these 
        /// previously cleared out word list arrays
        /// </summary>
        /// <returns>
        /// Nothing is returned
        /// </returns>
        /// <example>
        /// <code>
        /// sp.flushSndXWordList()
        /// </code>
        /// </example>
		public void flushSndXWordList()
		{
			if(htKeyMap.Count>0)
			{
				htKeyMap.Clear();		
			}
		}

        /// <summary>
        /// Essentially, this is a refresh function.
        /// The function loadLexicon() is called. It 
        /// re-loads, into memory, the word
        /// list file into the class level hashtables, 
        /// called ht and htKeyMap.
        /// </summary>
        /// <returns>
        /// Nothing is returned
        /// </returns>
        /// <example>
        /// <code>
        /// sp.reloadWordLists();
        /// </code>
        /// </example>
		public void reloadWordLists()
		{
			// Always reads the file given to the constructor, even if the current lexicon came
			// from the database.
			this.loadLexicon();
		}

        /// <summary>
        /// This function getSoundexCode(string s) returns a four character 
        /// soundex code: the uppercased first letter of the word followed 
        /// by the digit codes of the following letters, padded with zeros.
        /// The function's parameter is the string, 
        /// which is the actual word.
        /// </summary>
        /// <param name="s">This is the word/string for which you want a soundex code</param>
        /// <returns>
        /// A string value is returned, which represents the
        /// soundex value. An empty word gives an empty string.
        /// </returns>
        /// <example>
        /// <code>
        /// string value = sp.getSoundexCode("word"); 
        /// </code>
        /// </example>
		public string getSoundexCode(string s)
		{
			try
			{
				StringBuilder result = new StringBuilder();
				// An empty word yields an empty key with no padding, so every empty line in a word
				// list shares that one key.
				if (s.Length > 0) 
				{
					// First character is kept literally
					result.Append(Char.ToUpper(s[0]));
			
					// Process rest of characters
					for (int i = 1; i < s.Length && result.Length < 4; i++)
					{
						// Each letter is compared with the code of the letter just before it, not
						// with the last digit appended, so a vowel or other uncoded letter between
						// two same-coded letters lets the second one through. For "word": W, o
						// gives nothing, r gives 6, d gives 3, padded to W630.
						string val = EncodeChar(s[i]);
						// Skip double characters
						if (val != EncodeChar(s[i - 1]))
							result.Append(val);
					}
			
					// Append zero's if there are not enough characters in the code
					for (int i = result.Length; i < 4; i++)
						result.Append("0");
				}
				return result.ToString();
			}
			catch (Exception ex)
			{
				throw new Exception(ex.Message);
			}

		}

		// Translates a character to its soundex representation:
		//	1	BFPV
		//	2	CGJKQSXZ
		//	3	DT
		//	4	L
		//	5	MN
		//	6	R
		// The function call is meant for use with the getSoundexCode function.
		private static string EncodeChar(char c)
		{
			// Letters outside the table, including vowels, h, w and y, digits and punctuation,
			// encode to an empty string and add nothing to the key.
			switch (Char.ToLower(c))
			{
				case 'b':
				case 'f':
				case 'p':
				case 'v':
					return "1";
				case 'c':
				case 'g':
				case 'j':
				case 'k':
				case 'q':
				case 's':
				case 'x':
				case 'z':
					return "2";
				case 'd':
				case 't':
					return "3";
				case 'l':
					return "4";
				case 'm':
				case 'n':
					return "5";
				case 'r':
					return "6";
				default:
					return String.Empty;
			}
		}

        /// <summary>
        /// This function getFilteredSuggestions() returns the list of suggestions with 
        /// a similar morphology to the incoming word.       
        /// </summary>
        /// <param name="orgWord">This is the Mispelled word/string</param>
        /// <param name="pStr">This is the comma seperated list of words sharing the soundex code</param>
        /// <returns>
        /// A comma seperated list of strings is returned, which are the suggested replacement
        /// words for the mispelled word when the function is called. If no word
        /// matches, the function call returns the value "Not in List".
        /// </returns>
		private string getFilteredSuggestions(string orgWord, string pStr)
		{
            try
            {
                int orgWordLen;
                string wordEnding, suggestions;

                // Half the length, rounded down. For "spelng" (6 letters) this is 3, and the match
                // text starts at index 4, giving "ng". Callers only pass words longer than two
                // characters, so the start index never passes the end of the word.
                orgWordLen = Math.Abs(orgWord.Length / 2);
                wordEnding = orgWord.Substring(orgWordLen + 1, orgWord.Length - (orgWordLen + 1));

                // Escaped so that punctuation left in the word is matched literally, not read as a
                // pattern.
                string patt1 = Regex.Escape(wordEnding);
                System.Text.RegularExpressions.Match mchF;
                string predStr = "";
                System.Text.RegularExpressions.Regex r = new System.Text.RegularExpressions.Regex(patt1, RegexOptions.RightToLeft);
                char[] delimiters = new char[] { ',' };
                string[] candidates = pStr.Split(delimiters);
                int i;
                // Candidates keep their order in the group list, and a word listed twice is
                // suggested twice.
                for (i = 0; i < candidates.Length; i++)
                {
                    mchF = r.Match(candidates[i]);
                    if (mchF.Success)
                    {
                        predStr = predStr + candidates[i] + ",";
                    }
                }

                suggestions = "";
                if (predStr == "")
                {
                    suggestions = "Not in List";
                }
                else
                {
                    suggestions = predStr.Substring(0, predStr.Length - 1);
                }

                return suggestions;
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }           
		}

        /// <summary>
        /// This is the second and last step to this SpellChecker dll.
        /// You first run the loadLexicon() to load the word list, and create 
        /// a soundex table from it. Now actually simply call the function 
        /// doSpellChk(string sampleSentance) with the sentence to check.        
        /// </summary>
        /// <param name="sampleSentence">This is the sentence to be spellchecked.</param>
        /// <returns>
        /// An ArrayList of strings is returned, which contains the 
        /// mispellings along with their soundex suggestions.
        /// This array is what you must iterate through to get 
        /// all the mispelled words.
        /// There iteration value will look like this 
        /// "originalWord~comma seperated list of suggested words"
        /// If no suggestion matches, the suggestion part
        /// holds the value "Not in List".
        /// </returns>
        public ArrayList doSpellChk(string sampleSentence)
        {
            try
            {
                char[] delimiters = new char[] { ' ' };
                string[] words = sampleSentence.Split(delimiters);

                int i;
                string sKey = "";
                ArrayList oArrayList = new ArrayList(1);

                for (i = 0; i < words.Length; i++)
                {
                    // Tokens of one or two characters are never checked. Splitting on single
                    // spaces also gives empty tokens for repeated spaces, and this test skips
                    // them.
                    if (words[i].Length > 2)
                    {
                        //first if strip the word of any end puncs:
                        if (words[i].EndsWith(".") || words[i].EndsWith(",") || words[i].EndsWith(";") || words[i].EndsWith(":") || words[i].EndsWith("|") || words[i].EndsWith("}")
                            || words[i].EndsWith(")") || words[i].EndsWith("]") || words[i].EndsWith(">") || words[i].EndsWith("!") || words[i].EndsWith("*") || words[i].EndsWith("?"))
                        {
                            // Only one trailing mark is removed, and trailing marks are removed
                            // before leading ones. "(word)." keeps its ")" and is looked up as
                            // "word)".
                            words[i] = words[i].Substring(0, words[i].Length - 1);
                        }
                        //strip the word of any beginning puncs:
                        if (words[i].StartsWith("(") || words[i].StartsWith("<") || words[i].StartsWith("$") || words[i].StartsWith("@") || words[i].StartsWith("&")
                            || words[i].StartsWith("{") || words[i].StartsWith("[") || words[i].StartsWith("~") || words[i].StartsWith("`"))
                        {
                            words[i] = words[i].Substring(1);
                        }

                        //now check if the word is in the word list:
                        if (!ht.ContainsKey(words[i]) && !ht.ContainsKey(words[i].ToLower()))
                        {
                            sKey = this.getSoundexCode(words[i]); //get the Soundex Code from the word.
                            // A word with no soundex group in the dictionary is left out of the
                            // result entirely, so it never shows up as a misspelling.
                            if (htKeyMap.ContainsKey(sKey))
                            {
                                // Suggestions come only from the misspelled word's own soundex
                                // group, then narrowed by getFilteredSuggestions. Since the first
                                // letter is uppercased in the key, "Word" and "word" land in the
                                // same group.
                                string wordPlusSuggestions = words[i] + "~" + this.getFilteredSuggestions(words[i], htKeyMap[sKey].ToString());
                                oArrayList.Add(wordPlusSuggestions);
                            }
                        }
                    }
                }
                return oArrayList;
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
    }
}
