using System.Xml;

/// <summary>
/// Reads the store's query XML: a list of MyFilter elements, each naming a Field and its Value.
/// </summary>
public class XmlHelper
{
    /// <summary>The Value of the first MyFilter whose Field is the name; null when there is none.</summary>
    public static string GetQueryFieldValue(string queryXml, string fieldName)
    {
        XmlDocument doc = new XmlDocument();
        doc.XmlResolver = null;
        doc.LoadXml(queryXml);
        foreach (XmlNode node in doc.GetElementsByTagName("MyFilter"))
        {
            XmlAttribute field = node.Attributes["Field"];
            if (field != null && field.Value == fieldName)
            {
                XmlAttribute value = node.Attributes["Value"];
                return value == null ? null : value.Value;
            }
        }
        return null;
    }
}
