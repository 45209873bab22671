// Stand-in for Microsoft.Web.Administration: the configuration model. A Configuration is one XML
// file (applicationHost.config or a web.config); sections and elements are the file's XML elements,
// created when first asked for and dropped again on save when nothing was written into them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;

namespace Microsoft.Web.Administration
{
    internal sealed class ConfigFile
    {
        internal readonly string FilePath;
        internal readonly XmlDocument Doc = new XmlDocument();
        private readonly List<XmlElement> created = new List<XmlElement>();

        internal ConfigFile(string path)
        {
            FilePath = path;
            Doc.PreserveWhitespace = false;
            if (File.Exists(path))
                Doc.Load(path);
            else
                Doc.AppendChild(Doc.CreateElement("configuration"));
        }

        internal XmlElement Child(XmlElement parent, string name, bool create = true)
        {
            foreach (XmlNode n in parent.ChildNodes)
                if (n is XmlElement e && e.Name == name)
                    return e;
            if (!create)
                return null;
            XmlElement c = Doc.CreateElement(name);
            // configSections must stay the first child of <configuration>.
            if (name == "configSections" && parent == Doc.DocumentElement)
                parent.PrependChild(c);
            else
                parent.AppendChild(c);
            created.Add(c);
            return c;
        }

        internal XmlElement NewElement(string name) => Doc.CreateElement(name);

        /// <summary>A new child that is dropped again on save when nothing is written into it.</summary>
        internal XmlElement AppendTracked(XmlElement parent, XmlElement child)
        {
            parent.AppendChild(child);
            created.Add(child);
            return child;
        }

        internal void Save()
        {
            // Elements that were only looked at are not written.
            bool removed = true;
            while (removed)
            {
                removed = false;
                foreach (XmlElement e in created)
                {
                    bool bareLocation = e.Name == "location" && e.Attributes.Count == 1 && e.HasAttribute("path");
                    if (e.ParentNode != null && (!e.HasAttributes || bareLocation) && !e.HasChildNodes)
                    {
                        e.ParentNode.RemoveChild(e);
                        removed = true;
                    }
                }
            }
            created.Clear();
            string dir = Path.GetDirectoryName(Path.GetFullPath(FilePath));
            if (!string.IsNullOrEmpty(dir))
                Directory.CreateDirectory(dir);
            XmlWriterSettings ws = new XmlWriterSettings { Indent = true, IndentChars = "  ", OmitXmlDeclaration = Doc.FirstChild is XmlElement };
            using (XmlWriter w = XmlWriter.Create(FilePath, ws))
                Doc.Save(w);
        }
    }

    public sealed class Configuration
    {
        private readonly Func<ConfigFile> loader;
        private ConfigFile file;

        internal Configuration(Func<ConfigFile> loader)
        {
            this.loader = loader;
        }

        internal ConfigFile File => file ?? (file = loader());

        internal bool IsLoaded => file != null;

        public ConfigurationSection GetSection(string sectionPath) => GetSection(sectionPath, null);

        public ConfigurationSection GetSection(string sectionPath, string locationPath)
        {
            XmlElement parent = File.Doc.DocumentElement;
            if (!string.IsNullOrEmpty(locationPath))
                parent = Location(locationPath.Trim('/'));
            foreach (string part in sectionPath.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
                parent = File.Child(parent, part);
            return new ConfigurationSection(this, parent, sectionPath);
        }

        private XmlElement Location(string path)
        {
            XmlElement root = File.Doc.DocumentElement;
            foreach (XmlNode n in root.ChildNodes)
                if (n is XmlElement e && e.Name == "location" && string.Equals(e.GetAttribute("path").Trim('/'), path, StringComparison.OrdinalIgnoreCase))
                    return e;
            XmlElement loc = File.NewElement("location");
            loc.SetAttribute("path", path);
            return File.AppendTracked(root, loc);
        }

        public string[] GetLocationPaths()
        {
            return File.Doc.DocumentElement.ChildNodes.OfType<XmlElement>()
                .Where(e => e.Name == "location").Select(e => e.GetAttribute("path")).ToArray();
        }

        /// <summary>The section groups this file declares (no parent files stand behind it here).</summary>
        public SectionGroup GetEffectiveSectionGroup() => RootSectionGroup;

        public SectionGroup RootSectionGroup => new SectionGroup(this, File.Child(File.Doc.DocumentElement, "configSections"));
    }

    public class ConfigurationElement
    {
        internal Configuration Config;
        internal XmlElement Xml;
        private readonly Dictionary<string, object> typed = new Dictionary<string, object>();

        internal void Bind(Configuration config, XmlElement xml)
        {
            Config = config;
            Xml = xml;
        }

        internal ConfigFile File => Config.File;

        public object this[string attributeName]
        {
            get => GetAttributeValue(attributeName);
            set => SetAttributeValue(attributeName, value);
        }

        public string ElementTagName => Xml.Name;

        public bool IsLocallyStored => Xml.ParentNode != null;

        public ConfigurationAttributeCollection Attributes => new ConfigurationAttributeCollection(this);

        public ConfigurationChildElementCollection ChildElements => new ConfigurationChildElementCollection(this);

        public ConfigurationMethodCollection Methods => new ConfigurationMethodCollection();

        public ConfigurationElementSchema Schema => new ConfigurationElementSchema(Xml.Name);

        public ConfigurationAttribute GetAttribute(string attributeName) => new ConfigurationAttribute(this, attributeName);

        public object GetAttributeValue(string attributeName)
        {
            if (typed.TryGetValue(attributeName, out object v))
                return v;
            if (!Xml.HasAttribute(attributeName))
                return null;
            return Parse(Xml.GetAttribute(attributeName));
        }

        public void SetAttributeValue(string attributeName, object value)
        {
            if (value == null)
            {
                typed.Remove(attributeName);
                Xml.RemoveAttribute(attributeName);
                return;
            }
            typed[attributeName] = value;
            Xml.SetAttribute(attributeName, Format(value));
        }

        internal string GetString(string name, string dflt = null) => Xml.HasAttribute(name) ? Xml.GetAttribute(name) : dflt;

        internal bool GetBool(string name, bool dflt) => Xml.HasAttribute(name) ? string.Equals(Xml.GetAttribute(name), "true", StringComparison.OrdinalIgnoreCase) : dflt;

        internal long GetLong(string name, long dflt) => long.TryParse(Xml.GetAttribute(name), NumberStyles.Integer, CultureInfo.InvariantCulture, out long l) ? l : dflt;

        internal TimeSpan GetTimeSpan(string name, TimeSpan dflt) => TimeSpan.TryParse(Xml.GetAttribute(name), CultureInfo.InvariantCulture, out TimeSpan t) ? t : dflt;

        internal T GetEnum<T>(string name, T dflt) where T : struct => Enum.TryParse(Xml.GetAttribute(name), true, out T e) ? e : dflt;

        private static object Parse(string s)
        {
            if (string.Equals(s, "true", StringComparison.OrdinalIgnoreCase))
                return true;
            if (string.Equals(s, "false", StringComparison.OrdinalIgnoreCase))
                return false;
            if (s.Length > 0 && s.Length < 19 && (char.IsDigit(s[0]) || (s[0] == '-' && s.Length > 1)) && s.Skip(1).All(char.IsDigit))
            {
                long l = long.Parse(s, CultureInfo.InvariantCulture);
                if (l >= int.MinValue && l <= int.MaxValue)
                    return (int)l;
                return l;
            }
            return s;
        }

        internal static string Format(object value)
        {
            switch (value)
            {
                case bool b: return b ? "true" : "false";
                case TimeSpan t: return t.ToString("c", CultureInfo.InvariantCulture);
                case byte[] bytes: return string.Concat(bytes.Select(x => x.ToString("X2")));
                case Enum e: return e.ToString();
                default: return Convert.ToString(value, CultureInfo.InvariantCulture);
            }
        }

        public ConfigurationElement GetChildElement(string elementName)
        {
            ConfigurationElement e = new ConfigurationElement();
            e.Bind(Config, File.Child(Xml, elementName));
            return e;
        }

        public ConfigurationElementCollection GetCollection()
        {
            ConfigurationElementCollection c = new ConfigurationElementCollection();
            c.Bind(Config, Xml);
            return c;
        }

        public ConfigurationElementCollection GetCollection(string collectionName)
        {
            ConfigurationElementCollection c = new ConfigurationElementCollection();
            c.Bind(Config, File.Child(Xml, collectionName));
            return c;
        }

        public void Delete()
        {
            Xml.ParentNode?.RemoveChild(Xml);
        }
    }

    public class ConfigurationSection : ConfigurationElement
    {
        internal ConfigurationSection(Configuration config, XmlElement xml, string sectionPath)
        {
            Bind(config, xml);
            SectionPath = sectionPath;
        }

        public string SectionPath { get; }
    }

    public sealed class ConfigurationAttribute
    {
        private readonly ConfigurationElement owner;

        internal ConfigurationAttribute(ConfigurationElement owner, string name)
        {
            this.owner = owner;
            Name = name;
        }

        public string Name { get; }

        public object Value
        {
            get => owner.GetAttributeValue(Name);
            set => owner.SetAttributeValue(Name, value);
        }

        public bool IsInheritedFromDefaultValue => !owner.Xml.HasAttribute(Name);

        public void Delete() => owner.SetAttributeValue(Name, null);
    }

    public sealed class ConfigurationAttributeCollection : IEnumerable<ConfigurationAttribute>
    {
        private readonly ConfigurationElement owner;

        internal ConfigurationAttributeCollection(ConfigurationElement owner)
        {
            this.owner = owner;
        }

        private List<ConfigurationAttribute> Items => owner.Xml.Attributes.Cast<XmlAttribute>().Select(a => new ConfigurationAttribute(owner, a.Name)).ToList();

        public int Count => owner.Xml.Attributes.Count;

        public ConfigurationAttribute this[int index] => Items[index];

        public ConfigurationAttribute this[string name] => owner.GetAttribute(name);

        public IEnumerator<ConfigurationAttribute> GetEnumerator() => Items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class ConfigurationChildElementCollection : IEnumerable<ConfigurationElement>
    {
        private readonly ConfigurationElement owner;

        internal ConfigurationChildElementCollection(ConfigurationElement owner)
        {
            this.owner = owner;
        }

        private List<ConfigurationElement> Items
        {
            get
            {
                string itemTag = ConfigurationElementCollection.ItemTagFor(owner.Xml.Name);
                return owner.Xml.ChildNodes.OfType<XmlElement>()
                    .Where(x => x.Name != itemTag && x.Name != "add" && x.Name != "remove" && x.Name != "clear")
                    .Select(x => { ConfigurationElement e = new ConfigurationElement(); e.Bind(owner.Config, x); return e; }).ToList();
            }
        }

        public int Count => Items.Count;

        public ConfigurationElement this[int index] => Items[index];

        public ConfigurationElement this[string elementName] => owner.GetChildElement(elementName);

        public IEnumerator<ConfigurationElement> GetEnumerator() => Items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class ConfigurationElementSchema
    {
        internal ConfigurationElementSchema(string name)
        {
            Name = name;
        }

        public string Name { get; }
    }

    /// <summary>IIS runtime methods (Start, Stop, Recycle ...); this stand-in offers none through the schema.</summary>
    public sealed class ConfigurationMethod
    {
        public string Name { get; internal set; }

        public ConfigurationMethodSchema Schema { get; internal set; }
    }

    public sealed class ConfigurationMethodSchema
    {
        public string Name { get; internal set; }
    }

    public sealed class ConfigurationMethodCollection : IEnumerable<ConfigurationMethod>
    {
        private readonly List<ConfigurationMethod> items = new List<ConfigurationMethod>();

        public int Count => items.Count;

        public IEnumerator<ConfigurationMethod> GetEnumerator() => items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A collection is an XML element whose item children carry the collection's item tag
    /// (add, or the tag IIS uses for that collection); &lt;clear/&gt; and &lt;remove/&gt; are not items.</summary>
    public abstract class ConfigurationElementCollectionBase<T> : ConfigurationElement, IEnumerable<T> where T : ConfigurationElement
    {
        internal virtual string ItemTag => ConfigurationElementCollection.ItemTagFor(Xml.Name);

        protected virtual T CreateNewElement(string elementTagName)
        {
            return (T)(object)new ConfigurationElement();
        }

        private T Wrap(XmlElement x)
        {
            T e = CreateNewElement(x.Name);
            e.Bind(Config, x);
            return e;
        }

        internal List<T> Items => Xml.ChildNodes.OfType<XmlElement>().Where(x => x.Name == ItemTag).Select(Wrap).ToList();

        public int Count => Items.Count;

        public T this[int index] => Items[index];

        public bool AllowsAdd => true;

        public bool AllowsClear => true;

        public bool AllowsRemove => true;

        public T CreateElement() => CreateElement(ItemTag);

        public T CreateElement(string elementTagName) => Wrap(File.NewElement(elementTagName));

        public T Add(T element)
        {
            Xml.AppendChild(element.Xml);
            return element;
        }

        public T AddAt(int index, T element)
        {
            List<T> items = Items;
            if (index < items.Count)
                Xml.InsertBefore(element.Xml, items[index].Xml);
            else
                Xml.AppendChild(element.Xml);
            return element;
        }

        public void Clear()
        {
            foreach (XmlElement x in Xml.ChildNodes.OfType<XmlElement>().Where(x => x.Name == ItemTag || x.Name == "remove" || x.Name == "clear").ToList())
                Xml.RemoveChild(x);
            // As IIS does: the cleared collection also stops inheriting its parent's items.
            Xml.PrependChild(File.NewElement("clear"));
        }

        public int IndexOf(T element) => Items.FindIndex(i => i.Xml == element.Xml);

        public void Remove(T element)
        {
            if (element.Xml.ParentNode == Xml)
                Xml.RemoveChild(element.Xml);
        }

        public void RemoveAt(int index) => Remove(Items[index]);

        public IEnumerator<T> GetEnumerator() => Items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class ConfigurationElementCollection : ConfigurationElementCollectionBase<ConfigurationElement>
    {
        private static readonly Dictionary<string, string> itemTags = new Dictionary<string, string>
        {
            { "staticContent", "mimeMap" },
            { "httpErrors", "error" },
            { "customErrors", "error" },
            { "isapiFilters", "filter" },
            { "sites", "site" },
            { "bindings", "binding" },
            { "site", "application" },
            { "application", "virtualDirectory" },
            { "schedule", "add" },
        };

        internal static string ItemTagFor(string collectionTag) => itemTags.TryGetValue(collectionTag, out string t) ? t : "add";
    }

    public sealed class SectionGroup
    {
        private readonly Configuration config;
        private readonly XmlElement xml;

        internal SectionGroup(Configuration config, XmlElement xml)
        {
            this.config = config;
            this.xml = xml;
        }

        public string Name => xml.Name == "configSections" ? string.Empty : xml.GetAttribute("name");

        public string Type
        {
            get => xml.GetAttribute("type");
            set => xml.SetAttribute("type", value);
        }

        public SectionGroupCollection SectionGroups => new SectionGroupCollection(xml.ChildNodes.OfType<XmlElement>().Where(x => x.Name == "sectionGroup").Select(x => new SectionGroup(config, x)));

        public SectionDefinitionCollection Sections => new SectionDefinitionCollection(config, xml);
    }

    public sealed class SectionGroupCollection : IEnumerable<SectionGroup>
    {
        private readonly List<SectionGroup> items;

        internal SectionGroupCollection(IEnumerable<SectionGroup> items)
        {
            this.items = items.ToList();
        }

        public int Count => items.Count;

        public SectionGroup this[int index] => items[index];

        public SectionGroup this[string name] => items.FirstOrDefault(g => g.Name == name);

        public IEnumerator<SectionGroup> GetEnumerator() => items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class SectionDefinition
    {
        private readonly XmlElement xml;

        internal SectionDefinition(XmlElement xml)
        {
            this.xml = xml;
        }

        public string Name => xml.GetAttribute("name");

        public string Type
        {
            get => xml.GetAttribute("type");
            set => xml.SetAttribute("type", value);
        }

        public string AllowDefinition
        {
            get => xml.HasAttribute("allowDefinition") ? xml.GetAttribute("allowDefinition") : "Everywhere";
            set => xml.SetAttribute("allowDefinition", value);
        }

        public string AllowLocation
        {
            get => xml.HasAttribute("allowLocation") ? xml.GetAttribute("allowLocation") : "true";
            set => xml.SetAttribute("allowLocation", value);
        }

        public bool RequirePermission
        {
            get => !string.Equals(xml.GetAttribute("requirePermission"), "false", StringComparison.OrdinalIgnoreCase);
            set => xml.SetAttribute("requirePermission", value ? "true" : "false");
        }

        public string OverrideModeDefault
        {
            get => xml.HasAttribute("overrideModeDefault") ? xml.GetAttribute("overrideModeDefault") : "Allow";
            set => xml.SetAttribute("overrideModeDefault", value);
        }
    }

    public sealed class SectionDefinitionCollection : IEnumerable<SectionDefinition>
    {
        private readonly Configuration config;
        private readonly XmlElement xml;

        internal SectionDefinitionCollection(Configuration config, XmlElement xml)
        {
            this.config = config;
            this.xml = xml;
        }

        private List<SectionDefinition> Items => xml.ChildNodes.OfType<XmlElement>().Where(x => x.Name == "section").Select(x => new SectionDefinition(x)).ToList();

        public int Count => Items.Count;

        public SectionDefinition this[int index] => Items[index];

        public SectionDefinition this[string name] => Items.FirstOrDefault(s => s.Name == name);

        public IEnumerator<SectionDefinition> GetEnumerator() => Items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
