using System.IO;
using System.Linq;
using System.Xml;

namespace gallaLio
{
    /// <summary>Reads XML records by dotted element paths from the document element down ("resource.data.type").</summary>
    public static class XML
    {
        static XmlElement find(XmlDocument doc, string path)
        {
            var e = doc?.DocumentElement;
            if (e == null || string.IsNullOrEmpty(path)) return null;
            var names = path.Split('.');
            if (e.Name != names[0]) return null;
            foreach (var n in names.Skip(1))
                if ((e = e[n]) == null) return null;
            return e;
        }

        public static string xmlGetText(XmlDocument doc, string path)
        {
            return find(doc, path)?.InnerText.Trim();
        }

        /// <summary>The texts of the element's child elements; empty, never null, when it is absent.</summary>
        public static string[] xmlGetArray(XmlDocument doc, string path)
        {
            var e = find(doc, path);
            if (e == null) return new string[0];
            return e.ChildNodes.OfType<XmlElement>().Select(c => c.InnerText.Trim()).Where(t => t.Length > 0).ToArray();
        }

        /// <summary>A new document whose document element is a copy of the element at the path.</summary>
        public static XmlDocument xmlGetDoc(XmlDocument doc, string path)
        {
            var result = new XmlDocument();
            var e = find(doc, path);
            if (e != null) result.AppendChild(result.ImportNode(e, true));
            return result;
        }

        public static string xmlPrettyPrint(XmlDocument doc)
        {
            if (doc == null) return string.Empty;
            var sw = new StringWriter();
            using (var w = XmlWriter.Create(sw, new XmlWriterSettings { Indent = true, OmitXmlDeclaration = true }))
                doc.Save(w);
            return sw.ToString();
        }
    }
}
