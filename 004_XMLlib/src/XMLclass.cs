/*
 * Reads XML text into a tree of XMLelement nodes, each holding a name, attributes, a text value
 * and child nodes, and writes XML text line by line through a recorder kept on the same class.
 * Parse and Parse2 both pull nodes from an XmlReader and re-escape text through CleanValue. Parse
 * tracks nesting with a stack of open elements, and Parse2 tracks it with reader depth. Writing
 * needs BeginRecord first, then BeginBlock and EndBlock in matched pairs around AddElement,
 * AddOptionalElement or SetValue calls, and EndRecord to get the text. XMLelement offers lookups
 * over direct children that fall back to a caller default when a name, attribute or conversion is
 * missing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;

namespace XMLlib
{
    /// <summary>
    /// One instance serves as both parser and recorder; the recorder fields below are state shared
    /// across calls, so BeginRecord on a record that is in progress discards it.
    /// </summary>
    public class XMLclass
    {
        /// <summary>
        /// Output buffer, null until BeginRecord runs, so every writing method needs BeginRecord
        /// first.
        /// </summary>
        StringBuilder sbdXml;
        private int intIndent = 2;
        /// <summary>
        /// Nesting depth of open blocks, raised by BeginBlock and lowered by EndBlock; LevelSpaces
        /// multiplies it by intIndent.
        /// </summary>
        private int intLevel;
        /// <summary>
        /// Name of the innermost open block, which EndBlock uses for its closing tag.
        /// </summary>
        string strCurrentBlock = "";
        /// <summary>
        /// Names of the blocks enclosing the current one, with the empty string from the first
        /// BeginBlock at the bottom.
        /// </summary>
        Stack<string> stackBlockName;
        string strDebugInfo = "";

        /// <param name="strXml">XML string</param>
        public XMLelement Parse2(string strXml, bool blnRemoveCrLf = true)
        {
            // xelRoot is the parent that new elements are added to, xelLast is the element opened
            // most recently, and xelFirst is the outermost element, which is what gets returned.
            XMLelement xelRoot = null, xelFirst = null, xelNew, xelLast;
            XMLattribute xatNew;
            int intNodeCount, intDepth;
            bool blnEnd = false;
            bool blnRead;
            int intCountTest = 0;
            Stack<XMLelement> stackXel = new Stack<XMLelement>();

            StringReader stringReader = new StringReader(strXml);
            XmlReaderSettings xmlRS = new XmlReaderSettings();
            // DTDs are allowed, and with no resolver nothing external is fetched while reading.
            xmlRS.ProhibitDtd = false;
            xmlRS.XmlResolver = null;
            XmlReader xmlReader = XmlReader.Create(stringReader, xmlRS);

            xelRoot = null; xelLast = null;
            while (!blnEnd)
            {
                blnRead = true;
                try
                {
                    blnRead = xmlReader.Read();
                }
                catch
                {
                    // Any reader error, such as malformed XML, abandons the whole parse and
                    // returns null rather than a partial tree.
                    return null;
                }
                if (!blnRead)
                {
                    break;
                }
                intCountTest++;
                intDepth = xmlReader.Depth;
                switch (xmlReader.NodeType)
                {
                    case XmlNodeType.Element:
                        // Element
                        xelNew = new XMLelement();
                        xelNew.strName = xmlReader.Name;
                        xelNew.intDepth = intDepth;
                        for (intNodeCount = 0; intNodeCount < xmlReader.AttributeCount; intNodeCount++)
                        {
                            xmlReader.MoveToAttribute(intNodeCount);
                            xatNew = new XMLattribute();
                            xatNew.strName = xmlReader.Name;
                            xatNew.strValue = xmlReader.Value;
                            xelNew.lstAttributes.Add(xatNew);
                        }
                        if (xelRoot == null)
                        {
                            xelRoot = xelNew;
                            xelFirst = xelNew;
                        }
                        else if (intDepth > xelRoot.intDepth + 1)
                        {
                            // Reader depth grows by one per nesting level, so an element deeper
                            // than the parent's children is a child of xelLast; the parent is
                            // saved and xelLast takes its place. Example: for
                            // <a><b><c/></b><d/></a>, c at depth 2 pushes a and makes b the
                            // parent.
                            stackXel.Push(xelRoot);
                            xelRoot = xelLast;
                        }
                        else while (intDepth < xelRoot.intDepth + 1)
                        {
                            // A shallower element closes levels, so parents are popped until the
                            // parent's depth is one less than the new element's. In the example, d
                            // at depth 1 pops a back as the parent.
                            xelRoot = stackXel.Pop();
                        }
                        // Only the first element is skipped here, because it is the top of the
                        // tree rather than a child.
                        if (xelNew != xelRoot)
                        {
                            xelRoot.lstElements.Add(xelNew);
                        }
                        xelLast = xelNew;
                        break;
                    case XmlNodeType.CDATA:
                    case XmlNodeType.Text:
                        // Text is stored on the most recently opened element and replaces any
                        // earlier text there, so in mixed content the last text node wins.
                        xelLast.strValue = CleanValue(xmlReader.Value, blnRemoveCrLf);
                        break;
                    case XmlNodeType.Attribute:
                        break;
                    case XmlNodeType.EndElement:
                        break;
                }
            }
            return xelFirst;
        }
        public XMLelement Parse(string strXml, bool blnRemoveCrLf = true)
        {
            // xelRoot is the element currently open and its ancestors are on stackXel;
            // intOpenElements counts the open elements so the loop can stop when the outermost one
            // closes.
            XMLelement xelRoot = null, xelNew;
            XMLattribute xatNew;
            int intNodeCount;
            bool blnEnd = false;
            bool blnRead;
            Stack<XMLelement> stackXel = new Stack<XMLelement>();
            int intOpenElements = 0;
            int intCountTest = 0;

            StringReader stringReader = new StringReader(strXml);
            XmlReaderSettings xmlRS = new XmlReaderSettings();
            xmlRS.ProhibitDtd = false;
            xmlRS.XmlResolver = null;
            // With CheckCharacters off, characters outside the XML character range pass through
            // instead of failing the read.
            xmlRS.CheckCharacters = false;
            XmlReader xmlReader = XmlReader.Create(stringReader, xmlRS);

            xelRoot = null;
            while (!blnEnd)
            {
                blnRead = true;
                try
                {
                    blnRead = xmlReader.Read();
                }
                catch
                {
                    return null;
                }
                if (!blnRead)
                {
                    break;
                }
                intCountTest++;
                switch (xmlReader.NodeType)
                {
                    case XmlNodeType.Element:
                        intOpenElements++;
                        xelNew = new XMLelement();
                        // Each new element is attached to the open one, which is pushed so that it
                        // becomes current again when the child closes.
                        if (xelRoot != null)
                        {
                            xelRoot.lstElements.Add(xelNew);
                            stackXel.Push(xelRoot);
                        }
                        xelRoot = xelNew;
                        xelRoot.strName = xmlReader.Name;
                        for (intNodeCount = 0; intNodeCount < xmlReader.AttributeCount; intNodeCount++)
                        {
                            xmlReader.MoveToAttribute(intNodeCount);
                            xatNew = new XMLattribute();
                            xatNew.strName = xmlReader.Name;
                            xatNew.strValue = xmlReader.Value;
                            xelRoot.lstAttributes.Add(xatNew);
                        }
                        // Returns the reader from the last attribute to the element node, so that
                        // IsEmptyElement is read from the element itself.
                        xmlReader.MoveToElement();
                        // A self-closing element produces no EndElement node, so it is closed here
                        // in the same way.
                        if (xmlReader.IsEmptyElement)
                        {
                            intOpenElements--;
                            if (intOpenElements <= 0)
                            {
                                // A self-closing outermost element ends the parse at once.
                                blnEnd = true;
                            }
                            else
                            {
                                xelRoot = stackXel.Pop();
                            }
                        }
                        break;
                    case XmlNodeType.EndElement:
                        intOpenElements--;
                        if (intOpenElements <= 0)
                        {
                            // The outermost element has closed and xelRoot was not popped, so it
                            // is the returned top and any input after it is never read. Example:
                            // in <a><b/>x</a>, b pushes a, its empty close pops a back, x goes to
                            // a, and </a> arrives here with the count at 0.
                            blnEnd = true;
                        }
                        else
                        {
                            xelRoot = stackXel.Pop();
                        }
                        break;
                    case XmlNodeType.CDATA:
                    case XmlNodeType.Text:
                        // Text goes to the innermost open element and replaces any earlier text on
                        // it.
                        xelRoot.strValue = CleanValue(xmlReader.Value, blnRemoveCrLf);
                        break;
                    case XmlNodeType.Attribute:
                        break;
                }
            }
            // Null if the input held no element.
            return xelRoot;
        }
        /// <summary>
        /// Starts a new output by clearing the buffer, block names and level, then writes the XML
        /// declaration line.
        /// </summary>
        public void BeginRecord(int intIndentArg = 2)
        {
            strCurrentBlock = "";
            intIndent = intIndentArg;
            sbdXml = new StringBuilder();
            stackBlockName = new Stack<string>();
            sbdXml.AppendLine("<?xml version=\"1.0\"?>");
            intLevel = 0;
        }
        public string EndRecord()
        {
            return sbdXml.ToString();
        }
        /// <summary>
        /// Opens an element on its own line at the current indent, with at most one attribute, and
        /// nests later output one level deeper. Only the attribute value is escaped; names are
        /// written as given. The outer block's name is saved so EndBlock can restore it.
        /// </summary>
        public void BeginBlock(string strElementName, string strAttributeName = "", string strAttributeValue = "")
        {
            stackBlockName.Push(strCurrentBlock);
            strCurrentBlock = strElementName;
            sbdXml.Append(LevelSpaces() + "<" + strElementName);
            if (strAttributeName != "")
            {
                sbdXml.Append(" " + strAttributeName + "=\"" + CleanArgument(strAttributeValue) + "\"");
            }
            sbdXml.AppendLine(">");
            intLevel++;
        }
        public void EndBlock()
        {
            // Level drops before writing so the closing tag lines up with its opening tag; each
            // call must pair with an earlier BeginBlock.
            intLevel--;
            sbdXml.AppendLine(LevelSpaces() + "</" + strCurrentBlock + ">");
            // The count check keeps Pop from throwing on an empty stack; after the outermost block
            // closes, the current name is the empty string pushed first.
            if (stackBlockName.Count() > 0)
            {
                strCurrentBlock = stackBlockName.Pop();
            }
        }
        public void SetValue(string strValue)
        {
            // Writes escaped text on its own line, with no indentation, between the enclosing
            // block's tags.
            sbdXml.AppendLine(CleanArgument(strValue));
        }
        public void AddElement(string strElementName, string strValue)
        {
            // Writes a complete element with its escaped value on one indented line; the element
            // name is not escaped.
            sbdXml.AppendLine(LevelSpaces() + "<" + strElementName + ">" + CleanArgument(strValue) + "</" + strElementName + ">");
        }
        public void AddOptionalElement(string strElementName, string strValue)
        {
            // A null or empty value writes nothing, so absent data leaves no empty element behind.
            if (((strValue != null) && (strValue != "")))
            {
                sbdXml.AppendLine(LevelSpaces() + "<" + strElementName + ">" + CleanArgument(strValue) + "</" + strElementName + ">");
            }
        }
        string LevelSpaces()
        {
            if ((intLevel == 0))
            {
                return "";
            }
            // Indentation is intIndent times intLevel spaces; with an indent of 2 at level 3 that
            // is six spaces.
            return new string(' ', (intIndent * intLevel));
        }
        /// <summary>
        /// The reader has already turned entities into characters, so &amp; &lt; &gt; are escaped
        /// back and stored values keep their entity form; for example, a&amp;b is stored as
        /// a&amp;amp;b.
        /// </summary>
        string CleanValue(string strInput, bool blnRemoveCrLf = true)
        {
            StringBuilder sbdRes = new StringBuilder();
            char chrNext;
            for (int i = 0; i < strInput.Length; i++)
            {
                chrNext = strInput[i];
                if ((chrNext == '&'))
                {
                    sbdRes.Append("&amp;");
                }
                else if ((chrNext == '<'))
                {
                    sbdRes.Append("&lt;");
                }
                else if ((chrNext == '>'))
                {
                    sbdRes.Append("&gt;");
                }
                else if ((chrNext == '\n'))
                {
                    // With blnRemoveCrLf set, a newline is dropped; otherwise it becomes
                    // Environment.NewLine.
                    if (!blnRemoveCrLf)
                    {
                        sbdRes.AppendLine();
                    }
                }
                else if ((chrNext != '\r' && !Char.IsControl(chrNext)))
                {
                    // Carriage returns and every other control character, tab included, are
                    // dropped. Example: x CR LF TAB y with removal on gives xy.
                    sbdRes.Append(chrNext);
                }
            }
            return sbdRes.ToString();
        }
        /// <summary>
        /// Every caller in this class uses the default, so line breaks in written values are kept.
        /// </summary>
        string CleanArgument(string strInput, bool blnRemoveCrLf = false)
        {
            StringBuilder sbdRes = new StringBuilder();
            char chrNext;
            // Escapes a value for output. & < > become entities, a tab becomes &#9; and control
            // characters become numeric character references. Line breaks are kept unless
            // blnRemoveCrLf is set.
            for (int i = 0; i < strInput.Length; i++)
            {
                chrNext = strInput[i];
                if (chrNext == '&') // & needs to go first. Otherwise, it will escape other escape characters.
                {
                    sbdRes.Append("&amp;");
                }
                else if (chrNext == '<')
                {
                    sbdRes.Append("&lt;");
                }
                else if (chrNext == '>')
                {
                    sbdRes.Append("&gt;");
                }
                else if (chrNext == '\n')
                {
                    if (!blnRemoveCrLf)
                    {
                        sbdRes.Append('\n');
                    }
                }
                else if (chrNext == '\r')
                {
                    if (!blnRemoveCrLf)
                    {
                        sbdRes.Append('\r');
                    }
                }
                else if (chrNext == '\t')
                {
                    sbdRes.Append("&#9;");
                }
                else if (((chrNext > 127 && !Char.IsSurrogate(chrNext)) || Char.IsControl(chrNext)))
                {
                    // Non-ASCII characters also become references, so é becomes &#233;; surrogate
                    // halves are copied unchanged, which keeps a pair intact.
                    sbdRes.Append("&#");
                    sbdRes.Append((int)chrNext);
                    sbdRes.Append(';');
                }
                else
                {
                    sbdRes.Append(chrNext);
                }
            }
            // TrimEnd drops trailing whitespace, including trailing spaces and line breaks of the
            // value.
            return sbdRes.ToString().TrimEnd();
        }
        void SetDebugInfo(string strDebugArg = "")
        {
            strDebugInfo = strDebugArg;
        }
        public string GetDebugInfo()
        {
            // Returns the text last stored by SetDebugInfo, which is empty until then.
            return strDebugInfo;
        }
    }

    /// <summary>
    /// A node of the parsed tree. Fields start as empty strings and empty lists, so lookups on a
    /// fresh node return defaults rather than failing.
    /// </summary>
    public class XMLelement
    {
        public string strName;
        public List<XMLattribute> lstAttributes;
        public string strValue;
        public List<XMLelement> lstElements;
        /// <summary>
        /// Reader depth, set only by Parse2; Parse leaves it at 0.
        /// </summary>
        public int intDepth;

        public XMLelement()
        {
            strName = "";
            lstAttributes = new List<XMLattribute>();
            strValue = "";
            lstElements = new List<XMLelement>();
            intDepth = 0;
        }

        /// <summary>
        /// Searches direct children only and returns the first one with the exact, case-sensitive
        /// name, or null if there is none.
        /// </summary>
        public XMLelement Find(string strName)
        {
            foreach (XMLelement xel in lstElements)
            {
                if (xel.strName == strName)
                {
                    return xel;
                }
            }
            return null;
        }
        /// <summary>
        /// With no name, returns the node's own child list, so changes to that list change the
        /// tree. With a name, returns a new list of the direct children with that name, which is
        /// empty if there are none.
        /// </summary>
        public List<XMLelement> Elements(string strName = "")
        {
            if (lstElements == null)
            {
                return new List<XMLelement>();
            }
            else if (strName == "")
            {
                return lstElements;
            }
            List<XMLelement> lstRes = new List<XMLelement>();
            foreach (XMLelement xelCurrentelement in lstElements)
            {
                if (xelCurrentelement.strName == strName)
                {
                    lstRes.Add(xelCurrentelement);
                }
            }
            return lstRes;
        }
        /// <summary>
        /// Reads an attribute of the first direct child with the given name; the default is
        /// returned when that child or that attribute is missing.
        /// </summary>
        public string AttributeOf(string strElementName, string strAttributeName, string strDefValue = "")
        {
            XMLelement xel = Find(strElementName);
            if (xel == null)
            {
                return strDefValue;
            }
            foreach (XMLattribute xat in xel.lstAttributes)
            {
                if (xat.strName == strAttributeName)
                {
                    return xat.strValue;
                }
            }
            return strDefValue;
        }
        /// <summary>
        /// An empty name reads this node's own value. Values come back as CleanValue stored them,
        /// with &amp; &lt; &gt; still escaped.
        /// </summary>
        public string ValueOf(string strElementName = "", string strDefValue = "")
        {
            if (strElementName == "")
            {
                return strValue;
            }
            XMLelement xel = Find(strElementName);
            if (xel == null)
            {
                return strDefValue;
            }
            return xel.strValue;
        }
        /// <summary>
        /// A missing child, empty text, or text that Convert.ToInt32 rejects, such as 3.5 or a
        /// number beyond the Int32 range, yields the default.
        /// </summary>
        public int intValueOf(string strElementName = "", int intDefValue = 0)
        {
            if (strElementName == "")
            {
                try
                {
                    return Convert.ToInt32(strValue);
                }
                catch
                {
                    return intDefValue;
                }
            }
            XMLelement xel = Find(strElementName);
            if (xel == null)
            {
                return intDefValue;
            }
            try
            {
                return Convert.ToInt32(xel.strValue);
            }
            catch
            {
                return intDefValue;
            }
        }
        public double dblValueOf(string strElementName = "", double dblDefValue = 0.0)
        {
            if (strElementName == "")
            {
                try
                {
                    return Convert.ToDouble(strValue);
                }
                catch
                {
                    return dblDefValue;
                }
            }
            XMLelement xel = Find(strElementName);
            if (xel == null)
            {
                return dblDefValue;
            }
            try
            {
                return Convert.ToDouble(xel.strValue);
            }
            catch
            {
                return dblDefValue;
            }
        }
        /// <summary>
        /// Only true or false in any letter case, with optional surrounding whitespace, is
        /// accepted; other text such as 1 yields the default.
        /// </summary>
        public bool blnValueOf(string strElementName = "", bool blnDefValue = false)
        {
            if (strElementName == "")
            {
                try
                {
                    return Convert.ToBoolean(strValue);
                }
                catch
                {
                    return blnDefValue;
                }
            }
            XMLelement xel = Find(strElementName);
            if (xel == null)
            {
                return blnDefValue;
            }
            try
            {
                return Convert.ToBoolean(xel.strValue);
            }
            catch
            {
                return blnDefValue;
            }
        }
    }

    /// <summary>
    /// Name and value of one attribute. The value is kept as the reader returned it, without the
    /// CleanValue escaping that text values get.
    /// </summary>
    public class XMLattribute
    {
        public string strName;
        public string strValue;

        public XMLattribute()
        {
            strName = "";
            strValue = "";
        }

    }
}
