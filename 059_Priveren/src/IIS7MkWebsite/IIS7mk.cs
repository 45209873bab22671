/*
 * Edits IIS web configuration for one site, or one virtual path under it, through
 * Microsoft.Web.Administration. The constructor opens a single ServerManager and Configuration,
 * and every edit method changes that shared Configuration object. Edits only take effect once
 * Commit calls CommitChanges, so Commit must be called after all edits.
 */
using System;
using System.Collections.Generic;
using Microsoft.Web.Administration;

namespace IIS7MkWebsite {
    public class NameValuePair {
        public string sName;
        public object sValue;
        public NameValuePair(string name, object val) {
            sName = name;
            sValue = val;
        }
    }

    class IISConfig2 {
        private Configuration config;
        private Microsoft.Web.Administration.ServerManager serverManager;
        private string websiteName;

        /// <summary>
        /// A null virtual path becomes empty, which opens the site-level configuration rather than
        /// a path-level one.
        /// </summary>
        public IISConfig2(string mywebsiteName, string myVirtualPath){
            websiteName = mywebsiteName;
            if (myVirtualPath == null) {
                myVirtualPath = "";
            }
            serverManager = new Microsoft.Web.Administration.ServerManager();
            if (myVirtualPath.Length == 0) {
                config = serverManager.GetWebConfiguration(websiteName);
            } else {
                config = serverManager.GetWebConfiguration(websiteName, myVirtualPath);
            }
        }

        public void CreateOrUpdateElement(string sectionName, string eleName, List<NameValuePair> listAttribs) {
			ConfigurationSection section = config.GetSection(sectionName);
            // Attributes are set in list order, so if a name appears twice, the later value wins.
            ConfigurationElement element = section.GetChildElement(eleName);
            foreach (NameValuePair p in listAttribs) {
                element.SetAttributeValue(p.sName, p.sValue);
            }
        }

        /// <summary>
        /// The first pair in listAttribs is the match key, so an empty list throws. For example,
        /// with pairs ("name","X") and ("path","*.x"), the first element whose name is "X" is
        /// removed, and a new element with both attributes is added at the front or the end.
        /// </summary>
        public void SetSection(string sectionName, string eleName, bool bAddAt0, List<NameValuePair> listAttribs) {
            ConfigurationSection section = config.GetSection(sectionName);
            ConfigurationElementCollection collection = section.GetCollection();
            NameValuePair p = listAttribs[0];
            string key = p.sName;
            object value = p.sValue;
            if(collection != null) {
                bool added = false;
                foreach (ConfigurationElement ele in collection) {
                    foreach (ConfigurationAttribute attr in ele.Attributes) {
                        // Both values are cast to String, so the key pair's value must be a
                        // string.
                        if (attr.Name == key && (String)attr.Value == (String)value) {
                            collection.Remove(ele);
                            added = true;
                            break;
                        }
                    }
                    // Only the first matching element is removed.
                    if (added) {
                        break;
                    }
                }
            }
            ConfigurationElement myEle = collection.CreateElement(eleName);
            foreach (NameValuePair pp in listAttribs) {
                myEle[pp.sName] = pp.sValue;
            }
            if (bAddAt0) {
                collection.AddAt(0, myEle);
            } else {
                collection.Add(myEle);
            }
        }

        /// <summary>
        /// A bool is stored on the section attribute, unlike SetSectionAttribute, which stores a
        /// string.
        /// </summary>
        public void SetSectionBoolean(string sectionName, string attrName, bool bValue) {
            ConfigurationSection section = config.GetSection(sectionName);
            section[attrName] =  bValue;
        }

        public void SetSectionAttribute(string sectionName, string attrName, string attrValue) {
            ConfigurationSection section = config.GetSection(sectionName);
            section[attrName] = attrValue;
        }

        /// <summary>
        /// Only the root's direct section groups are searched. If no group and section match, the
        /// method changes nothing and reports nothing.
        /// </summary>
        public void ChangeConfigSectionGroup(string sectionGroup, string sectionName, string sectionType) {
            SectionGroup rsg = config.RootSectionGroup;
            bool bFind = false;
            foreach (SectionGroup sg in rsg.SectionGroups) {
                if (sg.Name == sectionGroup) {
                    foreach (SectionDefinition section in sg.Sections) {
                        if (sectionName == section.Name) {
                            section.Type = sectionType;
                            bFind = true;
                            break;
                        }
                    }
                }
                if (bFind) {
                    return;
                }
            }
        }

        /// <summary>
        /// Writes every pending edit made through this instance's Configuration.
        /// </summary>
        public void Commit() {
            serverManager.CommitChanges();
        }
    }
}
