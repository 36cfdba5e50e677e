// Stand-in for the handheld's configuration store (Microsoft.WindowsMobile.Configuration). The store is
// the wap-provisioningdoc file devicestore.xml beside this assembly, shared by every program of its folder.
using System.IO;
using System.Xml;

namespace Microsoft.WindowsMobile.Configuration
{
    public static class ConfigurationManager
    {
        /// <summary>
        /// A characteristic-query returns a copy of the store's characteristic of that type; a
        /// characteristic sets each of its parms in the store, which is then saved.
        /// </summary>
        public static XmlDocument ProcessConfiguration(XmlDocument configDoc, bool returnResults)
        {
            string path = Path.Combine(Path.GetDirectoryName(typeof(ConfigurationManager).Assembly.Location), "devicestore.xml");
            XmlDocument store = new XmlDocument();
            store.Load(path);
            XmlDocument result = new XmlDocument();
            XmlElement root = result.CreateElement("wap-provisioningdoc");
            result.AppendChild(root);
            bool changed = false;
            foreach (XmlElement request in configDoc.DocumentElement.ChildNodes)
            {
                if (request.Name == "characteristic-query")
                {
                    XmlNode found = Find(store.DocumentElement, "characteristic", "type", request.GetAttribute("type"));
                    if (found != null)
                        root.AppendChild(result.ImportNode(found, true));
                }
                else
                {
                    Apply(store.DocumentElement, request);
                    changed = true;
                }
            }
            if (changed)
                store.Save(path);
            return result;
        }

        private static XmlElement Find(XmlElement parent, string name, string key, string value)
        {
            foreach (XmlNode child in parent.ChildNodes)
            {
                XmlElement e = child as XmlElement;
                if (e != null && e.Name == name && e.GetAttribute(key) == value)
                    return e;
            }
            return null;
        }

        // Walks the request's characteristics into the store, adding what is missing, and sets its parms.
        private static void Apply(XmlElement storeParent, XmlElement request)
        {
            string key = request.Name == "parm" ? "name" : "type";
            XmlElement target = Find(storeParent, request.Name, key, request.GetAttribute(key));
            if (target == null)
            {
                target = storeParent.OwnerDocument.CreateElement(request.Name);
                target.SetAttribute(key, request.GetAttribute(key));
                storeParent.AppendChild(target);
            }
            if (request.Name == "parm")
                target.SetAttribute("value", request.GetAttribute("value"));
            foreach (XmlElement child in request.ChildNodes)
                Apply(target, child);
        }
    }
}
