/*
 * Keeps a small XML document of run status and per-domain access tokens in the shared memory map,
 * keyed by the domain name given to the constructor. The constructor loads what is already in
 * memory, rebuilds it when it is empty, unreadable or of another version, and makes sure this
 * domain's element exists. The property setters and WriteDomainToken then edit the document in
 * place, and nothing reaches shared memory until SaveToMemory writes the whole document back.
 * Times are stored as tick counts, with readable date parts as attributes.
 */
using System;
using System.Xml;

namespace OAuth2Token
{
    //[Xml-Version]
    //    <SylaZa Version="2.0.0">
    //        <LastStart>
    //        <LastEnd>
    //        <Exception>
    //        <Debug>
    //        <Domain_...>
    //            <Token>
    //            <Expiration>
    //            <Exception>
    //            <Debug>
    //            <LastRun>
    //        </Domain_...>
    //    </SylaZa>

    internal class XmlOAuth2Token
    {
        /// <summary>
        /// Expiration given to a new domain; it is long past, so IsExpired reports true until a
        /// token is written.
        /// </summary>
        private readonly DateTime _invalidDate = new DateTime(1950, 12, 31);
        private readonly string _xmlVersion = "2.0.0";
        private XmlDocument _xmlDocument;
        private string _domain;
        private string _xmlDomainKey;

        /// <summary>
        /// The XML cache lives in shared memory named "SylaZa" so other local programs can read
        /// tokens.
        /// </summary>
        internal readonly MemoryFile MF = new MemoryFile();

        internal string XmlVersion { get { return _xmlDocument.DocumentElement.Attributes.GetNamedItem("Version").Value; } }

        internal DateTime LastStart
        {
            // Reads the tick count written by AddOrUpdateDateTimeNode; the attributes are ignored.
            get { return new DateTime(Convert.ToInt64(_xmlDocument.DocumentElement.SelectSingleNode("LastStart").InnerText)); }
            set { AddOrUpdateDateTimeNode(_xmlDocument.DocumentElement, "LastStart", value); }
        }

        internal DateTime LastEnd
        {
            get { return new DateTime(Convert.ToInt64(_xmlDocument.DocumentElement.SelectSingleNode("LastEnd").InnerText)); }
            set { AddOrUpdateDateTimeNode(_xmlDocument.DocumentElement, "LastEnd", value); }
        }

        internal string Exception
        {
            get { return _xmlDocument.DocumentElement.SelectSingleNode("Exception").InnerText; }
            // Sets both the root node and this domain's node, so the domain element must exist
            // first, which the constructor ensures before any assignment.
            set { _xmlDocument.DocumentElement.SelectSingleNode("Exception").InnerText = value; _xmlDocument.DocumentElement.SelectSingleNode(_xmlDomainKey + "/Exception").InnerText = value; }
        }

        internal string Debug
        {
            get { return _xmlDocument.DocumentElement.SelectSingleNode("Debug").InnerText; }
            set { _xmlDocument.DocumentElement.SelectSingleNode("Debug").InnerText = value; _xmlDocument.DocumentElement.SelectSingleNode(_xmlDomainKey + "/Debug").InnerText = value; }
        }

        /// <summary>
        /// A missing Expiration node gives a null string, which Convert.ToInt64 turns into 0, so
        /// the result is tick zero and IsExpired reports true.
        /// </summary>
        internal DateTime Expiration() => new DateTime(Convert.ToInt64(_xmlDocument.DocumentElement.SelectSingleNode(_xmlDomainKey + "/Expiration")?.InnerText));

        internal bool IsExpired()
        {
            // Same one-minute margin as MsOAuth2.IsExpired, applied to the cached expiry.
            DateTime now = DateTime.Now.AddMinutes(1);
            return DateTime.Compare(Expiration(), now) < 0;
        }

        internal XmlOAuth2Token(string Domain)
        {
            _domain = Domain;
            // For domain "Settings" the element is Domain_Settings; the name has to be a valid XML
            // element name, or creating the element throws.
            _xmlDomainKey = "Domain_" + _domain;
            _xmlDocument = new XmlDocument();

            try
            {
                MF.CreateOrOpen("SylaZa");

                string current = MF.Read();

                if (!string.IsNullOrWhiteSpace(current))
                {
                    _xmlDocument.LoadXml(current);

                    // A matching version keeps other domains' entries and only adds this one if it
                    // is absent.
                    if (XmlVersion == _xmlVersion)
                    {
                        AddMissingDomain();
                        Exception = string.Empty;
                    }
                    else
                    {
                        // A document of another version is discarded whole, other domains
                        // included.
                        InitializeXml();
                        Exception = "Xml version not match!";
                    }
                }
                else
                {
                    InitializeXml();
                }
            }
            catch (Exception e)
            {
                // Also reached for unparseable content or a failed map open; the document is
                // rebuilt before Exception is set, since its setter needs the nodes.
                InitializeXml();
                Exception = e.Message;
            }
        }

        private void InitializeXml()
        {
            _xmlDocument = new XmlDocument();

            XmlNode elemRoot = _xmlDocument.CreateElement("SylaZa");
            _xmlDocument.AppendChild(elemRoot);

            var xmlAttribute = _xmlDocument.CreateAttribute("Version");
            xmlAttribute.Value = _xmlVersion;
            elemRoot.Attributes.Append(xmlAttribute);

            AddOrUpdateDateTimeNode(elemRoot, "LastStart", DateTime.Now);
            AddOrUpdateDateTimeNode(elemRoot, "LastEnd", DateTime.Now);
            AddOrUpdateNode(elemRoot, "Exception", string.Empty);
            AddOrUpdateNode(elemRoot, "Debug", "Initialized");

            AddMissingDomain();
        }

        /// <summary>
        /// An existing domain element is left as it is, so a cached token survives a new run.
        /// </summary>
        private void AddMissingDomain()
        {
            XmlNode elemDomain = _xmlDocument.DocumentElement.SelectSingleNode(_xmlDomainKey);
            if (elemDomain == null)
            {
                elemDomain = _xmlDocument.CreateElement(_xmlDomainKey);
                _xmlDocument.DocumentElement.AppendChild(elemDomain);

                AddOrUpdateNode(elemDomain, "Token", string.Empty);
                AddOrUpdateDateTimeNode(elemDomain, "Expiration", _invalidDate);
                AddOrUpdateNode(elemDomain, "Exception", string.Empty);
                AddOrUpdateNode(elemDomain, "Debug", "Initialized");
            }
        }

        internal void WriteDomainToken(MsOAuth2 oAuth2)
        {
            // Relies on the domain element made by the constructor; LastRun is added here on the
            // first write.
            XmlNode elemDomain = _xmlDocument.DocumentElement.SelectSingleNode(_xmlDomainKey);
            AddOrUpdateNode(elemDomain, "Token", oAuth2.Token);
            AddOrUpdateDateTimeNode(elemDomain, "Expiration", oAuth2.Expiration);
            AddOrUpdateDateTimeNode(elemDomain, "LastRun", DateTime.Now);
        }

        /// <summary>
        /// Updates the first child of that name or appends one, so repeated calls never add
        /// duplicates.
        /// </summary>
        private void AddOrUpdateNode(XmlNode XmlParentNode, string NodeName, string Value)
        {
            XmlElement elem = (XmlElement)XmlParentNode.SelectSingleNode(NodeName);
            if (elem == null)
            {
                elem = _xmlDocument.CreateElement(NodeName);
                XmlParentNode.AppendChild(elem);
            }
            elem.InnerText = Value;
        }

        private void AddOrUpdateDateTimeNode(XmlNode XmlParentNode, string NodeName, DateTime Value)
        {
            XmlElement elem = (XmlElement)XmlParentNode.SelectSingleNode(NodeName);
            if (elem == null)
            {
                elem = _xmlDocument.CreateElement(NodeName);
                XmlParentNode.AppendChild(elem);
            }
            elem.InnerText = Value.Ticks.ToString();

            // Append replaces an attribute of the same name, so repeated updates keep one of each.
            var xmlAttribute = _xmlDocument.CreateAttribute("Year");
            xmlAttribute.Value = Value.Year.ToString();
            elem.Attributes.Append(xmlAttribute);

            xmlAttribute = _xmlDocument.CreateAttribute("Month");
            xmlAttribute.Value = Value.Month.ToString();
            elem.Attributes.Append(xmlAttribute);

            xmlAttribute = _xmlDocument.CreateAttribute("Day");
            xmlAttribute.Value = Value.Day.ToString();
            elem.Attributes.Append(xmlAttribute);

            xmlAttribute = _xmlDocument.CreateAttribute("Hour");
            xmlAttribute.Value = Value.Hour.ToString();
            elem.Attributes.Append(xmlAttribute);

            xmlAttribute = _xmlDocument.CreateAttribute("Minute");
            xmlAttribute.Value = Value.Minute.ToString();
            elem.Attributes.Append(xmlAttribute);

            xmlAttribute = _xmlDocument.CreateAttribute("Second");
            xmlAttribute.Value = Value.Second.ToString();
            elem.Attributes.Append(xmlAttribute);
        }

        /// <summary>
        /// Writes the full document over the map, whose fixed size bounds how large the document
        /// can grow.
        /// </summary>
        public void SaveToMemory() => MF.Write(_xmlDocument.OuterXml);
    }
}
