namespace CFG
{
    using System;
    using System.Collections;
    using System.IO;

    /// <summary>
    /// Holds Tag/Value pairs read from a Cfg file.
    /// </summary>
    public class CFGClnt
    {
        /// <summary>
        /// Constructor: creates an empty set of Tag/Value
        /// pairs, filled later by OpenCfgFile.
        /// </summary>
        public CFGClnt()
        {
            m_NumTagVals = 0;
        }

        /// <summary>
        /// Read in a Cfg file so that all its
        /// configuration values are ready for
        /// retrieval by GetVal.
        /// </summary>
        /// <param name="PathFileName"></param>
        public void OpenCfgFile(string PathFileName)
        {
            // Clearing state first means a second call replaces the earlier contents instead of
            // adding to them, and a missing file leaves the object empty.
            m_NumTagVals = 0;
            m_Tags.Clear();
            m_Vals.Clear();

            if (!File.Exists(PathFileName))
            {
                throw new CfgException(PathFileName + " does not exist.");
            }

            using (StreamReader sr = File.OpenText(PathFileName))
            {
                string L;
                while ((L = sr.ReadLine()) != null)
                {
                    // Trimming first lets an indented "#" line land at index 0 and be dropped
                    // whole by StripComment.
                    L = L.Trim();
                    L = StripComment(L);

                    string Tag;
                    string Val;
      
                    int cln = L.IndexOf(":");
                    if (cln > 0)
                    {
                        Tag = L.Substring(0, cln);
                        Tag = Tag.Trim();
                        Val = L.Substring(cln + 1); 
                        Val = Val.Trim();
                        AddTagVal(Tag, Val);
                    }
                }
                sr.Close();
            }
        }

        /// <summary>
        /// Get's passed a string to search for. It returns
        /// the value assigned to the Tag.
        /// </summary>
        /// <param name="Tag"></param>
        /// <returns></returns>
        public string GetVal(string Tag)
        {
            int i;
            string  TagUpper = Tag.ToUpper();

            for (i = 0; i < m_NumTagVals; i++)
            {
                // Tags are stored upper-cased, so matching the upper-cased query makes lookup
                // ignore letter case. A duplicate tag keeps its first value, because the scan
                // returns the earliest match.
                if (m_Tags[i].ToString() == TagUpper)
                {
                    return m_Vals[i].ToString();
                }
            }
            // An unknown tag gives "", which cannot be told apart from a tag that has an empty
            // value.
            return "";
        }
        
        /// <summary>
        /// Look through the string for a 
        /// comment character, return only
        /// the front part of the string.
        /// The comment character is '#'.
        /// </summary>
        /// <param name="LineInput"></param>
        /// <returns></returns>
        private String StripComment(String LineInput)
        {
            int pound = LineInput.IndexOf("#");
            String RtrnLine;

            // A "#" anywhere cuts the rest of the line, including inside a value, so "a: x#y"
            // yields "x".
            if (pound > 0) 
            { 
                RtrnLine = LineInput.Substring(0, pound);
            }
            else if (pound == 0 )
            {
                RtrnLine = "";
            }
            else
            {
                RtrnLine = LineInput;
            }
            return (RtrnLine);
        }

        /// <summary>
        /// Add a Tag/Value pair to the data structure
        /// </summary>
        /// <param name="Tag"></param>
        /// <param name="Val"></param>
        private void AddTagVal(String Tag, String Val)
        {
            m_Tags.Add(Tag.ToUpper());
            m_Vals.Add(Val);

            // The count must stay equal to both list lengths, since GetVal loops on it.
            m_NumTagVals++;
        }
        
        private int m_NumTagVals;
        private ArrayList m_Tags = new System.Collections.ArrayList();
        private ArrayList m_Vals = new System.Collections.ArrayList();

        /// <summary>
        ///  Generic exception
        /// </summary>
        public class CfgException : Exception
        {
            public CfgException( string message )
            : base(message)
            {
            }
            public CfgException(string message, Exception innerException )
            : base( message, innerException )

            {
            }
        }
    }

}
