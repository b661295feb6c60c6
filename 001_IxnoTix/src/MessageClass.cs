/*
 * Wraps an XML element as a message whose child elements and attributes can be read as typed
 * values. Each typed getter looks up a child element by name and parses its text. It returns the
 * caller's default when the element is absent or the text fails to parse, so readers such as the
 * scan-settings update never throw on partial or malformed XML. Parse and the XElement constructor
 * turn a string or an existing element into a message, and ToString emits it on one line.
 */
using System;
using System.Xml.Linq;

namespace IxnoTix
{
    public class MessageClass : XElement
    {
        public MessageClass(string name)
            : base(name)
        {
        }
        public MessageClass(string name, string value)
            : base(name)
        {
            Name = name;
            // The second argument is stored as a "Type" attribute, not as the element's text.
            SetAttributeValue("Type", value);
        }
        public MessageClass(XElement xml)
            : base(xml)
        {
        }

        public override string ToString()
        {
            return base.ToString(SaveOptions.DisableFormatting);
        }
        public string GetAttributeValue(string name)
        {
            return Attribute(name)?.Value;
        }
        public string GetElementValue(string name)
        {
            return Element(name)?.Value;
        }
        public int GetElementInteger(string name, int defaultValue)
        {
            if (this.Element(name) != null)
            {
                try
                {
                    // Any parse exception is swallowed and the default below is returned, for
                    // example text "abc" or a number beyond the Int32 range.
                    return Int32.Parse(this.Element(name).Value);
                }
                catch { }
            }

            return defaultValue;
        }
        public float GetElementFloat(string name, float defaultValue)
        {
            if (this.Element(name) != null)
            {
                try
                {
                    return Single.Parse(this.Element(name).Value);
                }
                catch { }
            }

            return defaultValue;
        }
        public bool GetElementBool(string name, bool defaultValue)
        {
            if (this.Element(name) != null)
            {
                try
                {
                    // bool.Parse ignores case, so the "True"/"False" text that bool.ToString
                    // writes reads back correctly.
                    return bool.Parse(this.Element(name).Value);
                }
                catch { }
            }

            return defaultValue;
        }
        public DateTime GetElementDttm(string name, DateTime defaultValue)
        {
            if (this.Element(name) != null)
            {
                try
                {
                    return DateTime.Parse(this.Element(name).Value);
                }
                catch { }
            }
            return defaultValue;
        }
        public static MessageClass Parse(string buffer)
        {
            return new MessageClass(XElement.Parse(buffer));
        }        
    }
}
