// Namespaces that the tool's files import and that hold none of the types it calls (the types it
// calls from them are built in this tool, in ValvoVex.DMZ.ConfigTool).
namespace ValvoVex.DMZ.Core.ControlPanel.Licensing { }
namespace ValvoVex.DMZ.Core.ControlPanel.XMLSynconizer { }
namespace ValvoVex.DMZ.Core.Credentials { }
namespace ValvoVex.DMZ.Core.Crypto { }
namespace ValvoVex.DMZ.Core.Diagnostics { }
namespace ValvoVex.DMZ.Core.FileTransfer { }
namespace ValvoVex.DMZ.Core.Management.X509 { }
namespace ValvoVex.DMZ.Core.Net { }
namespace ValvoVex.DMZ.UI.Winform.Extensions { }
namespace ValvoVex.DMZ.ConfigTool.Extensions { }
