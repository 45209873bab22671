/*
 * Runs a modal dialog in which the user picks a certificate, private key or public key from the
 * Windows user or machine certificate stores, a PFX, PEM or PPK file, or pasted public or SSH key
 * data. A NativeKeyStore is built with this form as its event sink, so its list calls report
 * results back through the IKeyStoreEvents methods. Those callbacks append to ArrayStores and
 * mArrayCerts, which getStoreList and listCertificates clear before each call and read right after
 * it. Whichever path produces a KeyItem stores it in currentCert and enables OK and Clear, and
 * GetSelectedEntry hands that item to the caller. SetSelectedEntry works the other way, opening
 * the tab for a saved KeyItem's container kind and loading it again.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using nsoftware.IPWorksSSH;

namespace App.Cryptography
{
  /// <summary>
  ///    Dialog for selecting a public key, private key or certificate.
  /// </summary>
  internal class KeySelectorForm : System.Windows.Forms.Form, IKeyStoreEvents
  {
    //Key container kinds
    private const int StoreUser = 0;
    /// <summary>
    /// Container kinds are passed to the key store and returned by KeyItem.getKeyContainerType;
    /// SetSelectedEntry maps each kind back to a tab.
    /// </summary>
    private const int StoreMachine = 1;
    private const int StorePfxFile = 2;
    private const int StorePemKey = 6;
    private const int StorePublicKeyFile = 8;
    private const int StorePublicKeyBlob = 9;
    private const int StoreSshPublicKeyBlob = 10;
    private const int StoreSshPublicKeyFile = 13;
    private const int StorePpkFile = 14;
    /// <summary>
    /// Passed only by the Key File tab's Open button.
    /// </summary>
    private const int StoreAutoDetect = 99;

    //Controls
    protected System.Windows.Forms.CheckBox ShowPasswordCheck;
    protected System.Windows.Forms.Label InstructionsLabel;
    protected System.Windows.Forms.Button CancelActionButton;
    protected System.Windows.Forms.Button OkButton;
    protected System.Windows.Forms.Button ClearButton;
    protected System.Windows.Forms.TabControl MainTabs;
    protected System.Windows.Forms.TabPage SystemStoreTab;
    protected System.Windows.Forms.TabPage UserStoreTab;
    protected System.Windows.Forms.TabPage PfxFileTab;
    protected System.Windows.Forms.TabPage PemFileTab;
    protected System.Windows.Forms.TabPage PpkFileTab;
    protected System.Windows.Forms.TabPage PublicKeyTab;
    protected System.Windows.Forms.TabPage SshPublicKeyTab;
    protected System.Windows.Forms.TabPage KeyFileTab;
    protected System.Windows.Forms.GroupBox SystemStoreGroup;
    protected System.Windows.Forms.GroupBox SystemCertificatesGroup;
    protected System.Windows.Forms.ComboBox SystemStoreCombo;
    protected System.Windows.Forms.ListView SystemCertificatesList;
    protected System.Windows.Forms.ColumnHeader SystemIssuedToColumn;
    protected System.Windows.Forms.ColumnHeader SystemIssuedByColumn;
    protected System.Windows.Forms.ColumnHeader SystemExpirationColumn;
    protected System.Windows.Forms.ColumnHeader SystemThumbprintColumn;
    protected System.Windows.Forms.GroupBox UserCertificatesGroup;
    protected System.Windows.Forms.ListView UserCertificatesList;
    protected System.Windows.Forms.ColumnHeader UserIssuedToColumn;
    protected System.Windows.Forms.ColumnHeader UserIssuedByColumn;
    protected System.Windows.Forms.ColumnHeader UserExpirationColumn;
    protected System.Windows.Forms.ColumnHeader UserThumbprintColumn;
    protected System.Windows.Forms.GroupBox UserStoreGroup;
    protected System.Windows.Forms.ComboBox UserStoreCombo;
    protected System.Windows.Forms.GroupBox UserAccountGroup;
    protected System.Windows.Forms.GroupBox PfxCertificatesGroup;
    protected System.Windows.Forms.ListView PfxCertificatesList;
    protected System.Windows.Forms.ColumnHeader PfxIssuedToColumn;
    protected System.Windows.Forms.ColumnHeader PfxIssuedByColumn;
    protected System.Windows.Forms.ColumnHeader PfxExpirationColumn;
    protected System.Windows.Forms.ColumnHeader PfxThumbprintColumn;
    protected System.Windows.Forms.GroupBox PfxFileGroup;
    protected System.Windows.Forms.Button PfxOpenButton;
    protected System.Windows.Forms.GroupBox PemKeyGroup;
    protected System.Windows.Forms.TextBox PemKeyTextBox;
    protected System.Windows.Forms.GroupBox PpkKeyGroup;
    protected System.Windows.Forms.TextBox PpkKeyTextBox;
    protected System.Windows.Forms.TextBox PfxFileTextBox;
    protected System.Windows.Forms.GroupBox PublicKeyDataGroup;
    protected System.Windows.Forms.TextBox PublicKeyDataTextBox;
    protected System.Windows.Forms.GroupBox PublicKeyGroup;
    protected System.Windows.Forms.Button PublicKeyOpenButton;
    protected System.Windows.Forms.Button PublicKeyBrowseButton;
    protected System.Windows.Forms.TextBox PublicKeyFileTextBox;
    protected System.Windows.Forms.OpenFileDialog KeyFileDialog;
    protected System.Windows.Forms.Label CurrentUserLabel;
    protected System.Windows.Forms.Button ChangeUserButton;
    protected System.Windows.Forms.Label PfxPasswordLabel;
    protected System.Windows.Forms.TextBox PfxPasswordTextBox;
    protected System.Windows.Forms.Label PfxLocationLabel;
    protected System.Windows.Forms.GroupBox PemFileGroup;
    protected System.Windows.Forms.Label PemPasswordLabel;
    protected System.Windows.Forms.TextBox PemPasswordTextBox;
    protected System.Windows.Forms.Label PemLocationLabel;
    protected System.Windows.Forms.Button PemOpenButton;
    protected System.Windows.Forms.TextBox PemFileTextBox;
    protected System.Windows.Forms.Button PemBrowseButton;
    protected System.Windows.Forms.GroupBox PpkFileGroup;
    protected System.Windows.Forms.Label PpkPasswordLabel;
    protected System.Windows.Forms.TextBox PpkPasswordTextBox;
    protected System.Windows.Forms.Label PpkLocationLabel;
    protected System.Windows.Forms.Button PpkOpenButton;
    protected System.Windows.Forms.TextBox PpkFileTextBox;
    protected System.Windows.Forms.Button PpkBrowseButton;
    protected System.Windows.Forms.GroupBox SshKeyDataGroup;
    protected System.Windows.Forms.TextBox SshKeyDataTextBox;
    protected System.Windows.Forms.GroupBox SshPublicKeyGroup;
    protected System.Windows.Forms.Button SshOpenButton;
    protected System.Windows.Forms.Button SshBrowseButton;
    protected System.Windows.Forms.TextBox SshFileTextBox;
    protected System.Windows.Forms.GroupBox KeyFileGroup;
    protected System.Windows.Forms.Label KeyPasswordLabel;
    protected System.Windows.Forms.TextBox KeyPasswordTextBox;
    protected System.Windows.Forms.Label KeyFileLabel;
    protected System.Windows.Forms.Button KeyOpenButton;
    protected System.Windows.Forms.TextBox KeyFileTextBox;
    protected System.Windows.Forms.Button KeyBrowseButton;
    protected System.Windows.Forms.GroupBox KeyDataGroup;
    protected System.Windows.Forms.Label KeyFormatLabel;
    protected System.Windows.Forms.TextBox KeyFormatTextBox;
    protected System.Windows.Forms.TextBox KeyDetailsTextBox;
    private System.Resources.ResourceManager resourceManager;

    /// <summary>
    /// The invariant culture lets DisplayIndependentDate parse English month abbreviations whatever
    /// the user's UI culture is.
    /// </summary>
    private static IFormatProvider fmt = System.Globalization.CultureInfo.InvariantCulture;

    /// <summary>
    /// The entry the dialog returns. It is null until a certificate or key is loaded or picked, and
    /// Clear or empty pasted key data sets it back to null.
    /// </summary>
    private KeyItem currentCert = null;
    /// <summary>
    /// Built with this form as its event target, so ListCertificates, ListUserStores and
    /// ListMachineStores report results through the IKeyStoreEvents methods below.
    /// </summary>
    private NativeKeyStore m_KR = null;
    private UserAccountManager userManager = null;
    /// <summary>
    /// Filled by FireCertList while m_KR.ListCertificates runs, then read and emptied by
    /// listCertificates.
    /// </summary>
    private ArrayList mArrayCerts = new ArrayList();
    /// <summary>
    /// Filled by FireStoreList while a store listing runs, then read and emptied by getStoreList.
    /// </summary>
    private ArrayList ArrayStores = new ArrayList();
    /// <summary>
    /// Set when only private keys may be chosen. It hides the public key tabs, narrows the PEM
    /// browse filter and limits which listed certificates are kept.
    /// </summary>
    private bool hideAll = false;

    //Methods
    private static string DisplayIndependentDate(string ds)
    {
      // Parses the key store's date text with the fixed pattern, then formats it as a short date
      // in the current culture. For example, "05-Mar-2030 14:00:00" becomes "3/5/2030" under
      // en-US. Text in any other shape throws a FormatException.
      return DateTime.ParseExact(ds
        , "dd-MMM-yyyy HH:mm:ss"
        , fmt)
        .ToShortDateString();
    }
    
    
    /// <summary>
    ///    Creates a selector for public keys and certificates.
    /// </summary>
    public KeySelectorForm() : this(false)
    {
    }

    /// <summary>
    ///    Creates a selector; when privateKeysOnly is set only private keys can be chosen.
    /// </summary>
    public KeySelectorForm(bool privateKeysOnly)
    {
      // Assigned before InitializeComponent and the tab setup so the later steps can read it.
      hideAll = privateKeysOnly;
      InitializeComponent();
      m_KR = new NativeKeyStore(this, this);
      userManager = new UserAccountManager();
      // The Key File tab is removed in every case, so its controls are never shown.
      MainTabs.TabPages.Remove(KeyFileTab);
      if (hideAll)
      {
        this.Name = "PrivateKeySelectorForm";
        this.Text = "Select a Private Key";
        MainTabs.TabPages.Remove(PublicKeyTab);
        MainTabs.TabPages.Remove(SshPublicKeyTab);
      }
      // Opens on the user store tab. The explicit onTabChanged call makes sure the user's store
      // list loads even if this assignment raised no SelectedIndexChanged event.
      MainTabs.SelectedTab = UserStoreTab;
      onTabChanged(null, null);
    }

    private void InitializeComponent()
    {
      this.CancelActionButton = new System.Windows.Forms.Button();
      this.OkButton = new System.Windows.Forms.Button();
      this.ClearButton = new System.Windows.Forms.Button();
      this.KeyFileDialog = new System.Windows.Forms.OpenFileDialog();
      this.MainTabs = new System.Windows.Forms.TabControl();
      this.SystemStoreTab = new System.Windows.Forms.TabPage();
      this.SystemCertificatesGroup = new System.Windows.Forms.GroupBox();
      this.SystemCertificatesList = new System.Windows.Forms.ListView();
      this.SystemIssuedToColumn = new System.Windows.Forms.ColumnHeader();
      this.SystemIssuedByColumn = new System.Windows.Forms.ColumnHeader();
      this.SystemExpirationColumn = new System.Windows.Forms.ColumnHeader();
      this.SystemThumbprintColumn = new System.Windows.Forms.ColumnHeader();
      this.SystemStoreGroup = new System.Windows.Forms.GroupBox();
      this.SystemStoreCombo = new System.Windows.Forms.ComboBox();
      this.UserStoreTab = new System.Windows.Forms.TabPage();
      this.UserAccountGroup = new System.Windows.Forms.GroupBox();
      this.CurrentUserLabel = new System.Windows.Forms.Label();
      this.ChangeUserButton = new System.Windows.Forms.Button();
      this.UserCertificatesGroup = new System.Windows.Forms.GroupBox();
      this.UserCertificatesList = new System.Windows.Forms.ListView();
      this.UserIssuedToColumn = new System.Windows.Forms.ColumnHeader();
      this.UserIssuedByColumn = new System.Windows.Forms.ColumnHeader();
      this.UserExpirationColumn = new System.Windows.Forms.ColumnHeader();
      this.UserThumbprintColumn = new System.Windows.Forms.ColumnHeader();
      this.UserStoreGroup = new System.Windows.Forms.GroupBox();
      this.UserStoreCombo = new System.Windows.Forms.ComboBox();
      this.PfxFileTab = new System.Windows.Forms.TabPage();
      this.PfxCertificatesGroup = new System.Windows.Forms.GroupBox();
      this.PfxCertificatesList = new System.Windows.Forms.ListView();
      this.PfxIssuedToColumn = new System.Windows.Forms.ColumnHeader();
      this.PfxIssuedByColumn = new System.Windows.Forms.ColumnHeader();
      this.PfxExpirationColumn = new System.Windows.Forms.ColumnHeader();
      this.PfxThumbprintColumn = new System.Windows.Forms.ColumnHeader();
      this.PfxFileGroup = new System.Windows.Forms.GroupBox();
      this.ShowPasswordCheck = new System.Windows.Forms.CheckBox();
      this.PfxPasswordLabel = new System.Windows.Forms.Label();
      this.PfxFileTextBox = new System.Windows.Forms.TextBox();
      this.PfxPasswordTextBox = new System.Windows.Forms.TextBox();
      this.PfxOpenButton = new System.Windows.Forms.Button();
      this.PfxLocationLabel = new System.Windows.Forms.Label();
      this.PemFileTab = new System.Windows.Forms.TabPage();
      this.PemFileGroup = new System.Windows.Forms.GroupBox();
      this.PemPasswordLabel = new System.Windows.Forms.Label();
      this.PemPasswordTextBox = new System.Windows.Forms.TextBox();
      this.PemLocationLabel = new System.Windows.Forms.Label();
      this.PemOpenButton = new System.Windows.Forms.Button();
      this.PemFileTextBox = new System.Windows.Forms.TextBox();
      this.PemBrowseButton = new System.Windows.Forms.Button();
      this.PemKeyGroup = new System.Windows.Forms.GroupBox();
      this.PemKeyTextBox = new System.Windows.Forms.TextBox();
      this.PpkFileTab = new System.Windows.Forms.TabPage();
      this.PpkFileGroup = new System.Windows.Forms.GroupBox();
      this.PpkPasswordLabel = new System.Windows.Forms.Label();
      this.PpkPasswordTextBox = new System.Windows.Forms.TextBox();
      this.PpkLocationLabel = new System.Windows.Forms.Label();
      this.PpkOpenButton = new System.Windows.Forms.Button();
      this.PpkFileTextBox = new System.Windows.Forms.TextBox();
      this.PpkBrowseButton = new System.Windows.Forms.Button();
      this.PpkKeyGroup = new System.Windows.Forms.GroupBox();
      this.PpkKeyTextBox = new System.Windows.Forms.TextBox();
      this.PublicKeyTab = new System.Windows.Forms.TabPage();
      this.PublicKeyDataGroup = new System.Windows.Forms.GroupBox();
      this.PublicKeyDataTextBox = new System.Windows.Forms.TextBox();
      this.PublicKeyGroup = new System.Windows.Forms.GroupBox();
      this.PublicKeyOpenButton = new System.Windows.Forms.Button();
      this.PublicKeyFileTextBox = new System.Windows.Forms.TextBox();
      this.PublicKeyBrowseButton = new System.Windows.Forms.Button();
      this.SshPublicKeyTab = new System.Windows.Forms.TabPage();
      this.SshPublicKeyGroup = new System.Windows.Forms.GroupBox();
      this.SshOpenButton = new System.Windows.Forms.Button();
      this.SshFileTextBox = new System.Windows.Forms.TextBox();
      this.SshBrowseButton = new System.Windows.Forms.Button();
      this.SshKeyDataGroup = new System.Windows.Forms.GroupBox();
      this.SshKeyDataTextBox = new System.Windows.Forms.TextBox();
      this.KeyFileTab = new System.Windows.Forms.TabPage();
      this.KeyFileGroup = new System.Windows.Forms.GroupBox();
      this.KeyPasswordLabel = new System.Windows.Forms.Label();
      this.KeyPasswordTextBox = new System.Windows.Forms.TextBox();
      this.KeyFileLabel = new System.Windows.Forms.Label();
      this.KeyOpenButton = new System.Windows.Forms.Button();
      this.KeyFileTextBox = new System.Windows.Forms.TextBox();
      this.KeyBrowseButton = new System.Windows.Forms.Button();
      this.KeyDataGroup = new System.Windows.Forms.GroupBox();
      this.KeyFormatLabel = new System.Windows.Forms.Label();
      this.KeyFormatTextBox = new System.Windows.Forms.TextBox();
      this.KeyDetailsTextBox = new System.Windows.Forms.TextBox();
      this.InstructionsLabel = new System.Windows.Forms.Label();
      this.MainTabs.SuspendLayout();
      this.SystemStoreTab.SuspendLayout();
      this.SystemCertificatesGroup.SuspendLayout();
      this.SystemStoreGroup.SuspendLayout();
      this.UserStoreTab.SuspendLayout();
      this.UserAccountGroup.SuspendLayout();
      this.UserCertificatesGroup.SuspendLayout();
      this.UserStoreGroup.SuspendLayout();
      this.PfxFileTab.SuspendLayout();
      this.PfxCertificatesGroup.SuspendLayout();
      this.PfxFileGroup.SuspendLayout();
      this.PemFileTab.SuspendLayout();
      this.PemFileGroup.SuspendLayout();
      this.PemKeyGroup.SuspendLayout();
      this.PpkFileTab.SuspendLayout();
      this.PpkFileGroup.SuspendLayout();
      this.PpkKeyGroup.SuspendLayout();
      this.PublicKeyTab.SuspendLayout();
      this.PublicKeyDataGroup.SuspendLayout();
      this.PublicKeyGroup.SuspendLayout();
      this.SshPublicKeyTab.SuspendLayout();
      this.SshPublicKeyGroup.SuspendLayout();
      this.SshKeyDataGroup.SuspendLayout();
      this.KeyFileTab.SuspendLayout();
      this.KeyFileGroup.SuspendLayout();
      this.KeyDataGroup.SuspendLayout();
      this.SuspendLayout();
      // 
      // CancelActionButton
      // 
      this.CancelActionButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
      this.CancelActionButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.CancelActionButton.Location = new System.Drawing.Point(525, 334);
      this.CancelActionButton.Name = "CancelActionButton";
      this.CancelActionButton.Size = new System.Drawing.Size(75, 23);
      this.CancelActionButton.TabIndex = 6;
      this.CancelActionButton.Text = "&Cancel";
      // 
      // OkButton
      // 
      this.OkButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
      this.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.OkButton.Enabled = false;
      this.OkButton.Location = new System.Drawing.Point(444, 334);
      this.OkButton.Name = "OkButton";
      this.OkButton.Size = new System.Drawing.Size(75, 23);
      this.OkButton.TabIndex = 5;
      this.OkButton.Text = "&OK";
      // 
      // ClearButton
      // 
      this.ClearButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
      this.ClearButton.Enabled = false;
      this.ClearButton.Location = new System.Drawing.Point(12, 334);
      this.ClearButton.Name = "ClearButton";
      this.ClearButton.Size = new System.Drawing.Size(75, 23);
      this.ClearButton.TabIndex = 6;
      this.ClearButton.Text = "Clea&r";
      this.ClearButton.Click += new System.EventHandler(this.Clear_Click);
      // 
      // MainTabs
      // 
      this.MainTabs.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.MainTabs.Controls.Add(this.SystemStoreTab);
      this.MainTabs.Controls.Add(this.UserStoreTab);
      this.MainTabs.Controls.Add(this.PfxFileTab);
      this.MainTabs.Controls.Add(this.PemFileTab);
      this.MainTabs.Controls.Add(this.PpkFileTab);
      this.MainTabs.Controls.Add(this.PublicKeyTab);
      this.MainTabs.Controls.Add(this.SshPublicKeyTab);
      this.MainTabs.Controls.Add(this.KeyFileTab);
      this.MainTabs.Location = new System.Drawing.Point(12, 12);
      this.MainTabs.Name = "MainTabs";
      this.MainTabs.SelectedIndex = 0;
      this.MainTabs.Size = new System.Drawing.Size(588, 316);
      this.MainTabs.TabIndex = 7;
      this.MainTabs.SelectedIndexChanged += new System.EventHandler(this.onTabChanged);
      // 
      // SystemStoreTab
      // 
      this.SystemStoreTab.Controls.Add(this.SystemCertificatesGroup);
      this.SystemStoreTab.Controls.Add(this.SystemStoreGroup);
      this.SystemStoreTab.Location = new System.Drawing.Point(4, 22);
      this.SystemStoreTab.Name = "SystemStoreTab";
      this.SystemStoreTab.Size = new System.Drawing.Size(580, 290);
      this.SystemStoreTab.TabIndex = 0;
      this.SystemStoreTab.Text = "System Store";
      // 
      // SystemCertificatesGroup
      // 
      this.SystemCertificatesGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.SystemCertificatesGroup.Controls.Add(this.SystemCertificatesList);
      this.SystemCertificatesGroup.Location = new System.Drawing.Point(3, 55);
      this.SystemCertificatesGroup.Name = "SystemCertificatesGroup";
      this.SystemCertificatesGroup.Size = new System.Drawing.Size(574, 232);
      this.SystemCertificatesGroup.TabIndex = 1;
      this.SystemCertificatesGroup.TabStop = false;
      this.SystemCertificatesGroup.Text = "Certificates";
      // 
      // SystemCertificatesList
      // 
      this.SystemCertificatesList.AllowColumnReorder = true;
      this.SystemCertificatesList.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.SystemCertificatesList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
        this.SystemIssuedToColumn,
        this.SystemIssuedByColumn,
        this.SystemExpirationColumn,
        this.SystemThumbprintColumn});
      this.SystemCertificatesList.FullRowSelect = true;
      this.SystemCertificatesList.HideSelection = false;
      this.SystemCertificatesList.Location = new System.Drawing.Point(6, 19);
      this.SystemCertificatesList.MultiSelect = false;
      this.SystemCertificatesList.Name = "SystemCertificatesList";
      this.SystemCertificatesList.Size = new System.Drawing.Size(562, 207);
      this.SystemCertificatesList.TabIndex = 0;
      this.SystemCertificatesList.UseCompatibleStateImageBehavior = false;
      this.SystemCertificatesList.View = System.Windows.Forms.View.Details;
      this.SystemCertificatesList.Click += new System.EventHandler(this.onCertificateSelected);
      // 
      // SystemIssuedToColumn
      // 
      this.SystemIssuedToColumn.Text = "Issued To";
      this.SystemIssuedToColumn.Width = 178;
      // 
      // SystemIssuedByColumn
      // 
      this.SystemIssuedByColumn.Text = "Issued By";
      this.SystemIssuedByColumn.Width = 178;
      // 
      // SystemExpirationColumn
      // 
      this.SystemExpirationColumn.Text = "Expiration Date";
      this.SystemExpirationColumn.Width = 85;
      // 
      // SystemThumbprintColumn
      // 
      this.SystemThumbprintColumn.Text = "Thumbprint";
      this.SystemThumbprintColumn.Width = 120;
      // 
      // SystemStoreGroup
      // 
      this.SystemStoreGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.SystemStoreGroup.Controls.Add(this.SystemStoreCombo);
      this.SystemStoreGroup.Location = new System.Drawing.Point(3, 3);
      this.SystemStoreGroup.Name = "SystemStoreGroup";
      this.SystemStoreGroup.Size = new System.Drawing.Size(574, 46);
      this.SystemStoreGroup.TabIndex = 0;
      this.SystemStoreGroup.TabStop = false;
      this.SystemStoreGroup.Text = "Store";
      // 
      // SystemStoreCombo
      // 
      this.SystemStoreCombo.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.SystemStoreCombo.Location = new System.Drawing.Point(6, 19);
      this.SystemStoreCombo.Name = "SystemStoreCombo";
      this.SystemStoreCombo.Size = new System.Drawing.Size(562, 21);
      this.SystemStoreCombo.TabIndex = 0;
      this.SystemStoreCombo.SelectedIndexChanged += new System.EventHandler(this.onMachineStoreSelectedChanged);
      // 
      // UserStoreTab
      // 
      this.UserStoreTab.Controls.Add(this.UserAccountGroup);
      this.UserStoreTab.Controls.Add(this.UserCertificatesGroup);
      this.UserStoreTab.Controls.Add(this.UserStoreGroup);
      this.UserStoreTab.Location = new System.Drawing.Point(4, 22);
      this.UserStoreTab.Name = "UserStoreTab";
      this.UserStoreTab.Size = new System.Drawing.Size(580, 290);
      this.UserStoreTab.TabIndex = 1;
      this.UserStoreTab.Text = "User Store";
      // 
      // UserAccountGroup
      // 
      this.UserAccountGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.UserAccountGroup.Controls.Add(this.CurrentUserLabel);
      this.UserAccountGroup.Controls.Add(this.ChangeUserButton);
      this.UserAccountGroup.Location = new System.Drawing.Point(329, 3);
      this.UserAccountGroup.Name = "UserAccountGroup";
      this.UserAccountGroup.Size = new System.Drawing.Size(248, 46);
      this.UserAccountGroup.TabIndex = 1;
      this.UserAccountGroup.TabStop = false;
      this.UserAccountGroup.Text = "User Account";
      // 
      // CurrentUserLabel
      // 
      this.CurrentUserLabel.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.CurrentUserLabel.Location = new System.Drawing.Point(6, 22);
      this.CurrentUserLabel.Name = "CurrentUserLabel";
      this.CurrentUserLabel.Size = new System.Drawing.Size(155, 18);
      this.CurrentUserLabel.TabIndex = 0;
      this.CurrentUserLabel.Text = "Current User";
      // 
      // ChangeUserButton
      // 
      this.ChangeUserButton.Location = new System.Drawing.Point(167, 17);
      this.ChangeUserButton.Name = "ChangeUserButton";
      this.ChangeUserButton.Size = new System.Drawing.Size(75, 23);
      this.ChangeUserButton.TabIndex = 1;
      this.ChangeUserButton.Text = "Change...";
      this.ChangeUserButton.Click += new System.EventHandler(this.changeUserClick);
      // 
      // UserCertificatesGroup
      // 
      this.UserCertificatesGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.UserCertificatesGroup.Controls.Add(this.UserCertificatesList);
      this.UserCertificatesGroup.Location = new System.Drawing.Point(3, 55);
      this.UserCertificatesGroup.Name = "UserCertificatesGroup";
      this.UserCertificatesGroup.Size = new System.Drawing.Size(574, 232);
      this.UserCertificatesGroup.TabIndex = 2;
      this.UserCertificatesGroup.TabStop = false;
      this.UserCertificatesGroup.Text = "Certificates";
      // 
      // UserCertificatesList
      // 
      this.UserCertificatesList.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.UserCertificatesList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
        this.UserIssuedToColumn,
        this.UserIssuedByColumn,
        this.UserExpirationColumn,
        this.UserThumbprintColumn});
      this.UserCertificatesList.FullRowSelect = true;
      this.UserCertificatesList.HideSelection = false;
      this.UserCertificatesList.Location = new System.Drawing.Point(6, 19);
      this.UserCertificatesList.MultiSelect = false;
      this.UserCertificatesList.Name = "UserCertificatesList";
      this.UserCertificatesList.Size = new System.Drawing.Size(562, 207);
      this.UserCertificatesList.TabIndex = 0;
      this.UserCertificatesList.UseCompatibleStateImageBehavior = false;
      this.UserCertificatesList.View = System.Windows.Forms.View.Details;
      this.UserCertificatesList.Click += new System.EventHandler(this.onCertificateSelected);
      // 
      // UserIssuedToColumn
      // 
      this.UserIssuedToColumn.Text = "Issued To";
      this.UserIssuedToColumn.Width = 178;
      // 
      // UserIssuedByColumn
      // 
      this.UserIssuedByColumn.Text = "Issued By";
      this.UserIssuedByColumn.Width = 178;
      // 
      // UserExpirationColumn
      // 
      this.UserExpirationColumn.Text = "Expiration Date";
      this.UserExpirationColumn.Width = 85;
      // 
      // UserThumbprintColumn
      // 
      this.UserThumbprintColumn.Text = "Thumbprint";
      this.UserThumbprintColumn.Width = 120;
      // 
      // UserStoreGroup
      // 
      this.UserStoreGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.UserStoreGroup.Controls.Add(this.UserStoreCombo);
      this.UserStoreGroup.Location = new System.Drawing.Point(3, 3);
      this.UserStoreGroup.Name = "UserStoreGroup";
      this.UserStoreGroup.Size = new System.Drawing.Size(320, 46);
      this.UserStoreGroup.TabIndex = 0;
      this.UserStoreGroup.TabStop = false;
      this.UserStoreGroup.Text = "Store";
      // 
      // UserStoreCombo
      // 
      this.UserStoreCombo.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.UserStoreCombo.Location = new System.Drawing.Point(6, 19);
      this.UserStoreCombo.Name = "UserStoreCombo";
      this.UserStoreCombo.Size = new System.Drawing.Size(308, 21);
      this.UserStoreCombo.TabIndex = 0;
      this.UserStoreCombo.SelectedIndexChanged += new System.EventHandler(this.onStoreSelectedChanged);
      // 
      // PfxFileTab
      // 
      this.PfxFileTab.Controls.Add(this.PfxCertificatesGroup);
      this.PfxFileTab.Controls.Add(this.PfxFileGroup);
      this.PfxFileTab.Location = new System.Drawing.Point(4, 22);
      this.PfxFileTab.Name = "PfxFileTab";
      this.PfxFileTab.Size = new System.Drawing.Size(580, 290);
      this.PfxFileTab.TabIndex = 2;
      this.PfxFileTab.Text = "PFX File";
      // 
      // PfxCertificatesGroup
      // 
      this.PfxCertificatesGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PfxCertificatesGroup.Controls.Add(this.PfxCertificatesList);
      this.PfxCertificatesGroup.Location = new System.Drawing.Point(3, 83);
      this.PfxCertificatesGroup.Name = "PfxCertificatesGroup";
      this.PfxCertificatesGroup.Size = new System.Drawing.Size(574, 204);
      this.PfxCertificatesGroup.TabIndex = 1;
      this.PfxCertificatesGroup.TabStop = false;
      this.PfxCertificatesGroup.Text = "Certificates";
      // 
      // PfxCertificatesList
      // 
      this.PfxCertificatesList.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PfxCertificatesList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
        this.PfxIssuedToColumn,
        this.PfxIssuedByColumn,
        this.PfxExpirationColumn,
        this.PfxThumbprintColumn});
      this.PfxCertificatesList.FullRowSelect = true;
      this.PfxCertificatesList.HideSelection = false;
      this.PfxCertificatesList.Location = new System.Drawing.Point(6, 19);
      this.PfxCertificatesList.MultiSelect = false;
      this.PfxCertificatesList.Name = "PfxCertificatesList";
      this.PfxCertificatesList.Size = new System.Drawing.Size(562, 179);
      this.PfxCertificatesList.TabIndex = 0;
      this.PfxCertificatesList.UseCompatibleStateImageBehavior = false;
      this.PfxCertificatesList.View = System.Windows.Forms.View.Details;
      this.PfxCertificatesList.Click += new System.EventHandler(this.onCertificateSelected);
      // 
      // PfxIssuedToColumn
      // 
      this.PfxIssuedToColumn.Text = "Issued To";
      this.PfxIssuedToColumn.Width = 178;
      // 
      // PfxIssuedByColumn
      // 
      this.PfxIssuedByColumn.Text = "Issued By";
      this.PfxIssuedByColumn.Width = 178;
      // 
      // PfxExpirationColumn
      // 
      this.PfxExpirationColumn.Text = "Expiration Date";
      this.PfxExpirationColumn.Width = 85;
      // 
      // PfxThumbprintColumn
      // 
      this.PfxThumbprintColumn.Text = "Thumbprint";
      this.PfxThumbprintColumn.Width = 120;
      // 
      // PfxFileGroup
      // 
      this.PfxFileGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PfxFileGroup.Controls.Add(this.ShowPasswordCheck);
      this.PfxFileGroup.Controls.Add(this.PfxPasswordLabel);
      this.PfxFileGroup.Controls.Add(this.PfxFileTextBox);
      this.PfxFileGroup.Controls.Add(this.PfxPasswordTextBox);
      this.PfxFileGroup.Controls.Add(this.PfxOpenButton);
      this.PfxFileGroup.Controls.Add(this.PfxLocationLabel);
      this.PfxFileGroup.Location = new System.Drawing.Point(3, 3);
      this.PfxFileGroup.Name = "PfxFileGroup";
      this.PfxFileGroup.Size = new System.Drawing.Size(574, 74);
      this.PfxFileGroup.TabIndex = 0;
      this.PfxFileGroup.TabStop = false;
      this.PfxFileGroup.Text = "PFX File";
      // 
      // ShowPasswordCheck
      // 
      this.ShowPasswordCheck.AutoSize = true;
      this.ShowPasswordCheck.Location = new System.Drawing.Point(466, 49);
      this.ShowPasswordCheck.Name = "ShowPasswordCheck";
      this.ShowPasswordCheck.Size = new System.Drawing.Size(102, 17);
      this.ShowPasswordCheck.TabIndex = 5;
      this.ShowPasswordCheck.Text = "S&how Password";
      this.ShowPasswordCheck.UseVisualStyleBackColor = true;
      this.ShowPasswordCheck.CheckedChanged += new System.EventHandler(this.showPasswordClick);
      // 
      // PfxPasswordLabel
      // 
      this.PfxPasswordLabel.Location = new System.Drawing.Point(6, 50);
      this.PfxPasswordLabel.Name = "PfxPasswordLabel";
      this.PfxPasswordLabel.Size = new System.Drawing.Size(120, 13);
      this.PfxPasswordLabel.TabIndex = 3;
      this.PfxPasswordLabel.Text = "&Password (Optional):";
      // 
      // PfxFileTextBox
      // 
      this.PfxFileTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PfxFileTextBox.Location = new System.Drawing.Point(132, 18);
      this.PfxFileTextBox.Name = "PfxFileTextBox";
      this.PfxFileTextBox.Size = new System.Drawing.Size(328, 20);
      this.PfxFileTextBox.TabIndex = 1;
      this.PfxFileTextBox.TextChanged += new System.EventHandler(this.onPathChanged);
      // 
      // PfxPasswordTextBox
      // 
      this.PfxPasswordTextBox.Location = new System.Drawing.Point(132, 47);
      this.PfxPasswordTextBox.Name = "PfxPasswordTextBox";
      this.PfxPasswordTextBox.Size = new System.Drawing.Size(328, 20);
      this.PfxPasswordTextBox.TabIndex = 4;
      this.PfxPasswordTextBox.UseSystemPasswordChar = true;
      // 
      // PfxOpenButton
      // 
      this.PfxOpenButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.PfxOpenButton.Location = new System.Drawing.Point(466, 16);
      this.PfxOpenButton.Name = "PfxOpenButton";
      this.PfxOpenButton.Size = new System.Drawing.Size(75, 23);
      this.PfxOpenButton.TabIndex = 2;
      this.PfxOpenButton.Text = "Op&en";
      this.PfxOpenButton.Click += new System.EventHandler(this.onOpenPFXClick);
      // 
      // PfxLocationLabel
      // 
      this.PfxLocationLabel.Location = new System.Drawing.Point(6, 21);
      this.PfxLocationLabel.Name = "PfxLocationLabel";
      this.PfxLocationLabel.Size = new System.Drawing.Size(120, 13);
      this.PfxLocationLabel.TabIndex = 0;
      this.PfxLocationLabel.Text = "PFX &File Location:";
      // 
      // PemFileTab
      // 
      this.PemFileTab.Controls.Add(this.PemFileGroup);
      this.PemFileTab.Controls.Add(this.PemKeyGroup);
      this.PemFileTab.Location = new System.Drawing.Point(4, 22);
      this.PemFileTab.Name = "PemFileTab";
      this.PemFileTab.Size = new System.Drawing.Size(580, 290);
      this.PemFileTab.TabIndex = 3;
      this.PemFileTab.Text = "PEM";
      // 
      // PemFileGroup
      // 
      this.PemFileGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PemFileGroup.Controls.Add(this.PemPasswordLabel);
      this.PemFileGroup.Controls.Add(this.PemPasswordTextBox);
      this.PemFileGroup.Controls.Add(this.PemLocationLabel);
      this.PemFileGroup.Controls.Add(this.PemOpenButton);
      this.PemFileGroup.Controls.Add(this.PemFileTextBox);
      this.PemFileGroup.Controls.Add(this.PemBrowseButton);
      this.PemFileGroup.Location = new System.Drawing.Point(3, 3);
      this.PemFileGroup.Name = "PemFileGroup";
      this.PemFileGroup.Size = new System.Drawing.Size(574, 74);
      this.PemFileGroup.TabIndex = 0;
      this.PemFileGroup.TabStop = false;
      this.PemFileGroup.Text = "PEM File";
      // 
      // PemPasswordLabel
      // 
      this.PemPasswordLabel.Location = new System.Drawing.Point(6, 50);
      this.PemPasswordLabel.Name = "PemPasswordLabel";
      this.PemPasswordLabel.Size = new System.Drawing.Size(120, 13);
      this.PemPasswordLabel.TabIndex = 3;
      this.PemPasswordLabel.Text = "&Password (Optional):";
      // 
      // PemPasswordTextBox
      // 
      this.PemPasswordTextBox.Location = new System.Drawing.Point(132, 47);
      this.PemPasswordTextBox.Name = "PemPasswordTextBox";
      this.PemPasswordTextBox.Size = new System.Drawing.Size(200, 20);
      this.PemPasswordTextBox.TabIndex = 4;
      this.PemPasswordTextBox.UseSystemPasswordChar = true;
      // 
      // PemLocationLabel
      // 
      this.PemLocationLabel.Location = new System.Drawing.Point(6, 21);
      this.PemLocationLabel.Name = "PemLocationLabel";
      this.PemLocationLabel.Size = new System.Drawing.Size(120, 13);
      this.PemLocationLabel.TabIndex = 0;
      this.PemLocationLabel.Text = "PEM &File Location:";
      // 
      // PemOpenButton
      // 
      this.PemOpenButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.PemOpenButton.Location = new System.Drawing.Point(493, 45);
      this.PemOpenButton.Name = "PemOpenButton";
      this.PemOpenButton.Size = new System.Drawing.Size(75, 23);
      this.PemOpenButton.TabIndex = 5;
      this.PemOpenButton.Text = "Op&en";
      this.PemOpenButton.Click += new System.EventHandler(this.onOpenClick);
      // 
      // PemFileTextBox
      // 
      this.PemFileTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PemFileTextBox.Location = new System.Drawing.Point(132, 18);
      this.PemFileTextBox.Name = "PemFileTextBox";
      this.PemFileTextBox.Size = new System.Drawing.Size(355, 20);
      this.PemFileTextBox.TabIndex = 1;
      this.PemFileTextBox.TextChanged += new System.EventHandler(this.onPEMPathChanged);
      // 
      // PemBrowseButton
      // 
      this.PemBrowseButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.PemBrowseButton.Location = new System.Drawing.Point(493, 16);
      this.PemBrowseButton.Name = "PemBrowseButton";
      this.PemBrowseButton.Size = new System.Drawing.Size(75, 23);
      this.PemBrowseButton.TabIndex = 2;
      this.PemBrowseButton.Text = "&Browse...";
      this.PemBrowseButton.Click += new System.EventHandler(this.onOpenPFXClick);
      // 
      // PemKeyGroup
      // 
      this.PemKeyGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PemKeyGroup.Controls.Add(this.PemKeyTextBox);
      this.PemKeyGroup.Location = new System.Drawing.Point(3, 83);
      this.PemKeyGroup.Name = "PemKeyGroup";
      this.PemKeyGroup.Size = new System.Drawing.Size(574, 204);
      this.PemKeyGroup.TabIndex = 1;
      this.PemKeyGroup.TabStop = false;
      this.PemKeyGroup.Text = "PEM-Encoded Key";
      // 
      // PemKeyTextBox
      // 
      this.PemKeyTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PemKeyTextBox.Font = new System.Drawing.Font("Courier New", 8.25F);
      this.PemKeyTextBox.Location = new System.Drawing.Point(6, 19);
      this.PemKeyTextBox.Multiline = true;
      this.PemKeyTextBox.Name = "PemKeyTextBox";
      this.PemKeyTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
      this.PemKeyTextBox.Size = new System.Drawing.Size(562, 179);
      this.PemKeyTextBox.TabIndex = 0;
      // 
      // PpkFileTab
      // 
      this.PpkFileTab.Controls.Add(this.PpkFileGroup);
      this.PpkFileTab.Controls.Add(this.PpkKeyGroup);
      this.PpkFileTab.Location = new System.Drawing.Point(4, 22);
      this.PpkFileTab.Name = "PpkFileTab";
      this.PpkFileTab.Size = new System.Drawing.Size(580, 290);
      this.PpkFileTab.TabIndex = 3;
      this.PpkFileTab.Text = "PPK";
      // 
      // PpkFileGroup
      // 
      this.PpkFileGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PpkFileGroup.Controls.Add(this.PpkPasswordLabel);
      this.PpkFileGroup.Controls.Add(this.PpkPasswordTextBox);
      this.PpkFileGroup.Controls.Add(this.PpkLocationLabel);
      this.PpkFileGroup.Controls.Add(this.PpkOpenButton);
      this.PpkFileGroup.Controls.Add(this.PpkFileTextBox);
      this.PpkFileGroup.Controls.Add(this.PpkBrowseButton);
      this.PpkFileGroup.Location = new System.Drawing.Point(3, 3);
      this.PpkFileGroup.Name = "PpkFileGroup";
      this.PpkFileGroup.Size = new System.Drawing.Size(574, 74);
      this.PpkFileGroup.TabIndex = 0;
      this.PpkFileGroup.TabStop = false;
      this.PpkFileGroup.Text = "PPK File";
      // 
      // PpkPasswordLabel
      // 
      this.PpkPasswordLabel.Location = new System.Drawing.Point(6, 50);
      this.PpkPasswordLabel.Name = "PpkPasswordLabel";
      this.PpkPasswordLabel.Size = new System.Drawing.Size(120, 13);
      this.PpkPasswordLabel.TabIndex = 3;
      this.PpkPasswordLabel.Text = "&Password (Optional):";
      // 
      // PpkPasswordTextBox
      // 
      this.PpkPasswordTextBox.Location = new System.Drawing.Point(132, 47);
      this.PpkPasswordTextBox.Name = "PpkPasswordTextBox";
      this.PpkPasswordTextBox.Size = new System.Drawing.Size(200, 20);
      this.PpkPasswordTextBox.TabIndex = 4;
      this.PpkPasswordTextBox.UseSystemPasswordChar = true;
      // 
      // PpkLocationLabel
      // 
      this.PpkLocationLabel.Location = new System.Drawing.Point(6, 21);
      this.PpkLocationLabel.Name = "PpkLocationLabel";
      this.PpkLocationLabel.Size = new System.Drawing.Size(120, 13);
      this.PpkLocationLabel.TabIndex = 0;
      this.PpkLocationLabel.Text = "PPK &File Location:";
      // 
      // PpkOpenButton
      // 
      this.PpkOpenButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.PpkOpenButton.Location = new System.Drawing.Point(493, 45);
      this.PpkOpenButton.Name = "PpkOpenButton";
      this.PpkOpenButton.Size = new System.Drawing.Size(75, 23);
      this.PpkOpenButton.TabIndex = 5;
      this.PpkOpenButton.Text = "Op&en";
      this.PpkOpenButton.Click += new System.EventHandler(this.onOpenClick);
      // 
      // PpkFileTextBox
      // 
      this.PpkFileTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PpkFileTextBox.Location = new System.Drawing.Point(132, 18);
      this.PpkFileTextBox.Name = "PpkFileTextBox";
      this.PpkFileTextBox.Size = new System.Drawing.Size(355, 20);
      this.PpkFileTextBox.TabIndex = 1;
      this.PpkFileTextBox.TextChanged += new System.EventHandler(this.onPPKPathChanged);
      // 
      // PpkBrowseButton
      // 
      this.PpkBrowseButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.PpkBrowseButton.Location = new System.Drawing.Point(493, 16);
      this.PpkBrowseButton.Name = "PpkBrowseButton";
      this.PpkBrowseButton.Size = new System.Drawing.Size(75, 23);
      this.PpkBrowseButton.TabIndex = 2;
      this.PpkBrowseButton.Text = "&Browse...";
      this.PpkBrowseButton.Click += new System.EventHandler(this.onOpenPFXClick);
      // 
      // PpkKeyGroup
      // 
      this.PpkKeyGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PpkKeyGroup.Controls.Add(this.PpkKeyTextBox);
      this.PpkKeyGroup.Location = new System.Drawing.Point(3, 83);
      this.PpkKeyGroup.Name = "PpkKeyGroup";
      this.PpkKeyGroup.Size = new System.Drawing.Size(574, 204);
      this.PpkKeyGroup.TabIndex = 1;
      this.PpkKeyGroup.TabStop = false;
      this.PpkKeyGroup.Text = "PEM-Encoded Key";
      // 
      // PpkKeyTextBox
      // 
      this.PpkKeyTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PpkKeyTextBox.Font = new System.Drawing.Font("Courier New", 8.25F);
      this.PpkKeyTextBox.Location = new System.Drawing.Point(6, 19);
      this.PpkKeyTextBox.Multiline = true;
      this.PpkKeyTextBox.Name = "PpkKeyTextBox";
      this.PpkKeyTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
      this.PpkKeyTextBox.Size = new System.Drawing.Size(562, 179);
      this.PpkKeyTextBox.TabIndex = 0;
      // 
      // PublicKeyTab
      // 
      this.PublicKeyTab.Controls.Add(this.PublicKeyDataGroup);
      this.PublicKeyTab.Controls.Add(this.PublicKeyGroup);
      this.PublicKeyTab.Location = new System.Drawing.Point(4, 22);
      this.PublicKeyTab.Name = "PublicKeyTab";
      this.PublicKeyTab.Size = new System.Drawing.Size(580, 290);
      this.PublicKeyTab.TabIndex = 4;
      this.PublicKeyTab.Text = "Public Key / Certificate";
      // 
      // PublicKeyDataGroup
      // 
      this.PublicKeyDataGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PublicKeyDataGroup.Controls.Add(this.PublicKeyDataTextBox);
      this.PublicKeyDataGroup.Location = new System.Drawing.Point(3, 55);
      this.PublicKeyDataGroup.Name = "PublicKeyDataGroup";
      this.PublicKeyDataGroup.Size = new System.Drawing.Size(574, 232);
      this.PublicKeyDataGroup.TabIndex = 1;
      this.PublicKeyDataGroup.TabStop = false;
      this.PublicKeyDataGroup.Text = "Public Key Data";
      // 
      // PublicKeyDataTextBox
      // 
      this.PublicKeyDataTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PublicKeyDataTextBox.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
      this.PublicKeyDataTextBox.Location = new System.Drawing.Point(6, 19);
      this.PublicKeyDataTextBox.Multiline = true;
      this.PublicKeyDataTextBox.Name = "PublicKeyDataTextBox";
      this.PublicKeyDataTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
      this.PublicKeyDataTextBox.Size = new System.Drawing.Size(562, 207);
      this.PublicKeyDataTextBox.TabIndex = 0;
      this.PublicKeyDataTextBox.ModifiedChanged += new System.EventHandler(this.onPublicKeyDataChanged);
      // 
      // PublicKeyGroup
      // 
      this.PublicKeyGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PublicKeyGroup.Controls.Add(this.PublicKeyOpenButton);
      this.PublicKeyGroup.Controls.Add(this.PublicKeyFileTextBox);
      this.PublicKeyGroup.Controls.Add(this.PublicKeyBrowseButton);
      this.PublicKeyGroup.Location = new System.Drawing.Point(3, 3);
      this.PublicKeyGroup.Name = "PublicKeyGroup";
      this.PublicKeyGroup.Size = new System.Drawing.Size(574, 46);
      this.PublicKeyGroup.TabIndex = 0;
      this.PublicKeyGroup.TabStop = false;
      this.PublicKeyGroup.Text = "Public Key";
      // 
      // PublicKeyOpenButton
      // 
      this.PublicKeyOpenButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.PublicKeyOpenButton.Location = new System.Drawing.Point(493, 17);
      this.PublicKeyOpenButton.Name = "PublicKeyOpenButton";
      this.PublicKeyOpenButton.Size = new System.Drawing.Size(75, 23);
      this.PublicKeyOpenButton.TabIndex = 2;
      this.PublicKeyOpenButton.Text = "Op&en";
      this.PublicKeyOpenButton.Click += new System.EventHandler(this.onOpenClick);
      // 
      // PublicKeyFileTextBox
      // 
      this.PublicKeyFileTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.PublicKeyFileTextBox.Location = new System.Drawing.Point(6, 19);
      this.PublicKeyFileTextBox.Name = "PublicKeyFileTextBox";
      this.PublicKeyFileTextBox.Size = new System.Drawing.Size(400, 20);
      this.PublicKeyFileTextBox.TabIndex = 0;
      // 
      // PublicKeyBrowseButton
      // 
      this.PublicKeyBrowseButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.PublicKeyBrowseButton.Location = new System.Drawing.Point(412, 17);
      this.PublicKeyBrowseButton.Name = "PublicKeyBrowseButton";
      this.PublicKeyBrowseButton.Size = new System.Drawing.Size(75, 23);
      this.PublicKeyBrowseButton.TabIndex = 1;
      this.PublicKeyBrowseButton.Text = "&Browse...";
      this.PublicKeyBrowseButton.Click += new System.EventHandler(this.onOpenPFXClick);
      // 
      // SshPublicKeyTab
      // 
      this.SshPublicKeyTab.Controls.Add(this.SshPublicKeyGroup);
      this.SshPublicKeyTab.Controls.Add(this.SshKeyDataGroup);
      this.SshPublicKeyTab.Location = new System.Drawing.Point(4, 22);
      this.SshPublicKeyTab.Name = "SshPublicKeyTab";
      this.SshPublicKeyTab.Size = new System.Drawing.Size(580, 290);
      this.SshPublicKeyTab.TabIndex = 5;
      this.SshPublicKeyTab.Text = "SSH Public Key";
      // 
      // SshPublicKeyGroup
      // 
      this.SshPublicKeyGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.SshPublicKeyGroup.Controls.Add(this.SshOpenButton);
      this.SshPublicKeyGroup.Controls.Add(this.SshFileTextBox);
      this.SshPublicKeyGroup.Controls.Add(this.SshBrowseButton);
      this.SshPublicKeyGroup.Location = new System.Drawing.Point(3, 3);
      this.SshPublicKeyGroup.Name = "SshPublicKeyGroup";
      this.SshPublicKeyGroup.Size = new System.Drawing.Size(574, 46);
      this.SshPublicKeyGroup.TabIndex = 0;
      this.SshPublicKeyGroup.TabStop = false;
      this.SshPublicKeyGroup.Text = "SSH Public Key";
      // 
      // SshOpenButton
      // 
      this.SshOpenButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.SshOpenButton.Location = new System.Drawing.Point(493, 17);
      this.SshOpenButton.Name = "SshOpenButton";
      this.SshOpenButton.Size = new System.Drawing.Size(75, 23);
      this.SshOpenButton.TabIndex = 2;
      this.SshOpenButton.Text = "Op&en";
      this.SshOpenButton.Click += new System.EventHandler(this.onOpenClick);
      // 
      // SshFileTextBox
      // 
      this.SshFileTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.SshFileTextBox.Location = new System.Drawing.Point(6, 19);
      this.SshFileTextBox.Name = "SshFileTextBox";
      this.SshFileTextBox.Size = new System.Drawing.Size(400, 20);
      this.SshFileTextBox.TabIndex = 0;
      // 
      // SshBrowseButton
      // 
      this.SshBrowseButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.SshBrowseButton.Location = new System.Drawing.Point(412, 17);
      this.SshBrowseButton.Name = "SshBrowseButton";
      this.SshBrowseButton.Size = new System.Drawing.Size(75, 23);
      this.SshBrowseButton.TabIndex = 1;
      this.SshBrowseButton.Text = "&Browse...";
      this.SshBrowseButton.Click += new System.EventHandler(this.onOpenPFXClick);
      // 
      // SshKeyDataGroup
      // 
      this.SshKeyDataGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.SshKeyDataGroup.Controls.Add(this.SshKeyDataTextBox);
      this.SshKeyDataGroup.Location = new System.Drawing.Point(3, 55);
      this.SshKeyDataGroup.Name = "SshKeyDataGroup";
      this.SshKeyDataGroup.Size = new System.Drawing.Size(574, 232);
      this.SshKeyDataGroup.TabIndex = 1;
      this.SshKeyDataGroup.TabStop = false;
      this.SshKeyDataGroup.Text = "SSH Public Key Data";
      // 
      // SshKeyDataTextBox
      // 
      this.SshKeyDataTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.SshKeyDataTextBox.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
      this.SshKeyDataTextBox.Location = new System.Drawing.Point(6, 19);
      this.SshKeyDataTextBox.Multiline = true;
      this.SshKeyDataTextBox.Name = "SshKeyDataTextBox";
      this.SshKeyDataTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
      this.SshKeyDataTextBox.Size = new System.Drawing.Size(562, 207);
      this.SshKeyDataTextBox.TabIndex = 0;
      this.SshKeyDataTextBox.ModifiedChanged += new System.EventHandler(this.onSSHKeyDataChanged);
      // 
      // KeyFileTab
      // 
      this.KeyFileTab.Controls.Add(this.KeyFileGroup);
      this.KeyFileTab.Controls.Add(this.KeyDataGroup);
      this.KeyFileTab.Location = new System.Drawing.Point(4, 22);
      this.KeyFileTab.Name = "KeyFileTab";
      this.KeyFileTab.Size = new System.Drawing.Size(580, 290);
      this.KeyFileTab.TabIndex = 6;
      this.KeyFileTab.Text = "Key File";
      // 
      // KeyFileGroup
      // 
      this.KeyFileGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.KeyFileGroup.Controls.Add(this.InstructionsLabel);
      this.KeyFileGroup.Controls.Add(this.KeyPasswordLabel);
      this.KeyFileGroup.Controls.Add(this.KeyPasswordTextBox);
      this.KeyFileGroup.Controls.Add(this.KeyFileLabel);
      this.KeyFileGroup.Controls.Add(this.KeyOpenButton);
      this.KeyFileGroup.Controls.Add(this.KeyFileTextBox);
      this.KeyFileGroup.Controls.Add(this.KeyBrowseButton);
      this.KeyFileGroup.Location = new System.Drawing.Point(3, 3);
      this.KeyFileGroup.Name = "KeyFileGroup";
      this.KeyFileGroup.Size = new System.Drawing.Size(574, 105);
      this.KeyFileGroup.TabIndex = 0;
      this.KeyFileGroup.TabStop = false;
      this.KeyFileGroup.Text = "Key File";
      // 
      // InstructionsLabel
      // 
      this.InstructionsLabel.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.InstructionsLabel.ForeColor = System.Drawing.SystemColors.ControlText;
      this.InstructionsLabel.Location = new System.Drawing.Point(6, 16);
      this.InstructionsLabel.Name = "InstructionsLabel";
      this.InstructionsLabel.Size = new System.Drawing.Size(562, 26);
      this.InstructionsLabel.TabIndex = 6;
      this.InstructionsLabel.Text = "Use the Browse button below to select a private key file. Key files of all standard formats are supported including: PFX, PPK, OpenSSH, PEM, etc. After selecting a file enter the password (if any) and press Open to load the key.";
      // 
      // KeyPasswordLabel
      // 
      this.KeyPasswordLabel.Location = new System.Drawing.Point(6, 80);
      this.KeyPasswordLabel.Name = "KeyPasswordLabel";
      this.KeyPasswordLabel.Size = new System.Drawing.Size(120, 13);
      this.KeyPasswordLabel.TabIndex = 3;
      this.KeyPasswordLabel.Text = "&Password (Optional):";
      // 
      // KeyPasswordTextBox
      // 
      this.KeyPasswordTextBox.Location = new System.Drawing.Point(132, 77);
      this.KeyPasswordTextBox.Name = "KeyPasswordTextBox";
      this.KeyPasswordTextBox.Size = new System.Drawing.Size(200, 20);
      this.KeyPasswordTextBox.TabIndex = 2;
      this.KeyPasswordTextBox.UseSystemPasswordChar = true;
      // 
      // KeyFileLabel
      // 
      this.KeyFileLabel.Location = new System.Drawing.Point(6, 51);
      this.KeyFileLabel.Name = "KeyFileLabel";
      this.KeyFileLabel.Size = new System.Drawing.Size(120, 13);
      this.KeyFileLabel.TabIndex = 0;
      this.KeyFileLabel.Text = "&File Location:";
      // 
      // KeyOpenButton
      // 
      this.KeyOpenButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.KeyOpenButton.Location = new System.Drawing.Point(493, 75);
      this.KeyOpenButton.Name = "KeyOpenButton";
      this.KeyOpenButton.Size = new System.Drawing.Size(75, 23);
      this.KeyOpenButton.TabIndex = 3;
      this.KeyOpenButton.Text = "Op&en";
      this.KeyOpenButton.Click += new System.EventHandler(this.onOpenClick);
      // 
      // KeyFileTextBox
      // 
      this.KeyFileTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.KeyFileTextBox.Location = new System.Drawing.Point(132, 48);
      this.KeyFileTextBox.Name = "KeyFileTextBox";
      this.KeyFileTextBox.Size = new System.Drawing.Size(355, 20);
      this.KeyFileTextBox.TabIndex = 0;
      this.KeyFileTextBox.TextChanged += new System.EventHandler(this.onOpenKeyPathChanged);
      // 
      // KeyBrowseButton
      // 
      this.KeyBrowseButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.KeyBrowseButton.Location = new System.Drawing.Point(493, 46);
      this.KeyBrowseButton.Name = "KeyBrowseButton";
      this.KeyBrowseButton.Size = new System.Drawing.Size(75, 23);
      this.KeyBrowseButton.TabIndex = 1;
      this.KeyBrowseButton.Text = "&Browse...";
      this.KeyBrowseButton.Click += new System.EventHandler(this.onOpenPFXClick);
      // 
      // KeyDataGroup
      // 
      this.KeyDataGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.KeyDataGroup.Controls.Add(this.KeyFormatLabel);
      this.KeyDataGroup.Controls.Add(this.KeyFormatTextBox);
      this.KeyDataGroup.Controls.Add(this.KeyDetailsTextBox);
      this.KeyDataGroup.Location = new System.Drawing.Point(3, 114);
      this.KeyDataGroup.Name = "KeyDataGroup";
      this.KeyDataGroup.Size = new System.Drawing.Size(574, 173);
      this.KeyDataGroup.TabIndex = 1;
      this.KeyDataGroup.TabStop = false;
      this.KeyDataGroup.Text = "Key Data";
      // 
      // KeyFormatLabel
      // 
      this.KeyFormatLabel.Location = new System.Drawing.Point(6, 16);
      this.KeyFormatLabel.Name = "KeyFormatLabel";
      this.KeyFormatLabel.Size = new System.Drawing.Size(120, 13);
      this.KeyFormatLabel.TabIndex = 1;
      this.KeyFormatLabel.Text = "Key Format :";
      // 
      // KeyFormatTextBox
      // 
      this.KeyFormatTextBox.Location = new System.Drawing.Point(132, 13);
      this.KeyFormatTextBox.Name = "KeyFormatTextBox";
      this.KeyFormatTextBox.ReadOnly = true;
      this.KeyFormatTextBox.Size = new System.Drawing.Size(200, 20);
      this.KeyFormatTextBox.TabIndex = 2;
      // 
      // KeyDetailsTextBox
      // 
      this.KeyDetailsTextBox.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.KeyDetailsTextBox.Font = new System.Drawing.Font("Courier New", 8.25F);
      this.KeyDetailsTextBox.Location = new System.Drawing.Point(6, 39);
      this.KeyDetailsTextBox.Multiline = true;
      this.KeyDetailsTextBox.Name = "KeyDetailsTextBox";
      this.KeyDetailsTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
      this.KeyDetailsTextBox.Size = new System.Drawing.Size(562, 128);
      this.KeyDetailsTextBox.TabIndex = 4;
      // 
      // KeySelectorForm
      // 
      this.AcceptButton = this.OkButton;
      this.CancelButton = this.CancelActionButton;
      this.ClientSize = new System.Drawing.Size(612, 369);
      this.Controls.Add(this.MainTabs);
      this.Controls.Add(this.OkButton);
      this.Controls.Add(this.ClearButton);
      this.Controls.Add(this.CancelActionButton);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.Name = "KeySelectorForm";
      this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
      this.Text = "Select a Public Key or Certificate";
      this.MainTabs.ResumeLayout(false);
      this.SystemStoreTab.ResumeLayout(false);
      this.SystemCertificatesGroup.ResumeLayout(false);
      this.SystemStoreGroup.ResumeLayout(false);
      this.UserStoreTab.ResumeLayout(false);
      this.UserAccountGroup.ResumeLayout(false);
      this.UserCertificatesGroup.ResumeLayout(false);
      this.UserStoreGroup.ResumeLayout(false);
      this.PfxFileTab.ResumeLayout(false);
      this.PfxCertificatesGroup.ResumeLayout(false);
      this.PfxFileGroup.ResumeLayout(false);
      this.PfxFileGroup.PerformLayout();
      this.PemFileTab.ResumeLayout(false);
      this.PemFileGroup.ResumeLayout(false);
      this.PemFileGroup.PerformLayout();
      this.PemKeyGroup.ResumeLayout(false);
      this.PemKeyGroup.PerformLayout();
      this.PpkFileTab.ResumeLayout(false);
      this.PpkFileGroup.ResumeLayout(false);
      this.PpkFileGroup.PerformLayout();
      this.PpkKeyGroup.ResumeLayout(false);
      this.PpkKeyGroup.PerformLayout();
      this.PublicKeyTab.ResumeLayout(false);
      this.PublicKeyDataGroup.ResumeLayout(false);
      this.PublicKeyDataGroup.PerformLayout();
      this.PublicKeyGroup.ResumeLayout(false);
      this.PublicKeyGroup.PerformLayout();
      this.SshPublicKeyTab.ResumeLayout(false);
      this.SshPublicKeyGroup.ResumeLayout(false);
      this.SshPublicKeyGroup.PerformLayout();
      this.SshKeyDataGroup.ResumeLayout(false);
      this.SshKeyDataGroup.PerformLayout();
      this.KeyFileTab.ResumeLayout(false);
      this.KeyFileGroup.ResumeLayout(false);
      this.KeyFileGroup.PerformLayout();
      this.KeyDataGroup.ResumeLayout(false);
      this.KeyDataGroup.PerformLayout();
      this.ResumeLayout(false);
    }

    private void Clear_Click(System.Object sender, System.EventArgs e)
    {
      // Clearing the path boxes raises their TextChanged handlers, which also empty the passwords,
      // the key text and the PFX certificate list. The public key and SSH boxes are left as they
      // are.
      SystemCertificatesList.SelectedItems.Clear();
      UserCertificatesList.SelectedItems.Clear();
      PfxCertificatesList.SelectedItems.Clear();
      PfxFileTextBox.Text = PemFileTextBox.Text = PpkFileTextBox.Text = KeyFileTextBox.Text = "";
      currentCert = null;
      ClearButton.Enabled = false;
    }

    /// <summary>
    /// Every tab switch disables OK until something on the new tab is picked. Only the two store
    /// tabs reload on a switch; the file tabs keep whatever they last showed.
    /// </summary>
    private void onTabChanged(System.Object sender, System.EventArgs e)
    {
      // Skips key store access while the form is hosted in the designer.
      if (!this.DesignMode)
      {
        OkButton.Enabled = false;
        if (MainTabs.SelectedTab == SystemStoreTab)
        {
          // Filling the combo selects its first store, and that runs
          // onMachineStoreSelectedChanged, which lists that store's certificates.
          getStoreList(StoreMachine, SystemStoreCombo);
        }
        else if (MainTabs.SelectedTab == UserStoreTab)
        {
          onUsernameChanged();
        }
      }
    }
    
    
    //Store events
    void IKeyStoreEvents.FireCertChain(byte[] aCert, String aIssuedBy, String aIssuedTo, String aThumbprint, int aKeyAlgorithm, int aLevel) {
    }  //FireCertChain

    void IKeyStoreEvents.FireCertList(byte[] aCert, String aIssuedBy, String aIssuedTo, String aThumbprintMD5, bool aLastReceived) {
      // In private-key-only mode, only the entry flagged as last received is kept, so each listing
      // adds at most one item. Otherwise every reported certificate is added.
      if ((hideAll) && (!aLastReceived)) return;
      // Each item records the store type, store name and password that m_KR holds at that moment,
      // so a chosen entry can later be opened again from the same store.
      mArrayCerts.Add(new KeyItem(m_KR.GetStoreType(), m_KR.GetStore(), m_KR.GetStorePassword(), aCert));
    }  //FireCertList
    
    void IKeyStoreEvents.FireKeyList(System.String aKeyBlob, int aKeyIndex, System.String aFingerprint, int aKeyAlgorithm) {}
    void IKeyStoreEvents.FireError(int aErrorCode, System.String aDescription) {}

    void IKeyStoreEvents.FireStoreList(String aStore) {
      // Store names are collected as they arrive; getStoreList copies them into the combo once the
      // listing call returns.
      ArrayStores.Add(aStore);
    }  //FireStoreList

    void IKeyStoreEvents.FireLog(int aLogLevel, System.String aMessage, System.String aLogType) {}
    
    /// <summary>
    /// Returns the current selection, or null if nothing was chosen or the choice was cleared.
    /// </summary>
    protected KeyItem GetSelectedEntry()
    {
      return currentCert;
    }
    
    protected void SetSelectedEntry(KeyItem value)
    {
      try 
      {
        if (value != null)
        {
          // First pass: select the tab that matches the container kind. An unknown kind leaves the
          // tab as it is, and the second switch then does nothing either.
          switch (value.getKeyContainerType())
          {
            case StoreUser:
              MainTabs.SelectedTab = UserStoreTab;
              break;
            case StoreMachine:
              MainTabs.SelectedTab = SystemStoreTab;
              break;
            case StorePfxFile:
              MainTabs.SelectedTab = PfxFileTab;
              break;
            case StorePemKey:
              MainTabs.SelectedTab = PemFileTab;
              break;
            case StorePpkFile:
              MainTabs.SelectedTab = PpkFileTab;
              break;
            case StorePublicKeyFile:
            case StorePublicKeyBlob:
              MainTabs.SelectedTab = PublicKeyTab;
              break;
            case StoreSshPublicKeyBlob:
            case StoreSshPublicKeyFile:
              MainTabs.SelectedTab = SshPublicKeyTab;
              break;
          }
        }
        else
        {
          // With no saved entry the dialog falls back to the system store tab.
          MainTabs.SelectedTab = SystemStoreTab;
        }
        
        // Called directly because assigning SelectedTab raises no event when that tab was already
        // selected. This fills the store combos before the entry is searched for.
        onTabChanged(null, null);   
        if (value != null)
        {
          switch (value.getKeyContainerType())
          {
            case StoreUser:
              // The match is looked for only among certificates of the store now selected in the
              // combo, which the reload above set to the first store.
              setSelectedCertificate(UserCertificatesList, value);
              break;
            case StoreMachine:
              setSelectedCertificate(SystemCertificatesList, value);
              break;
            case StorePfxFile:
              // For PFX entries the Cert bytes hold the file path. Setting the path raises
              // onPathChanged, which wipes the password box, so the password must be assigned
              // after the path.
              PfxFileTextBox.Text = StringUtil.BytesToString(value.getCert());
              PfxPasswordTextBox.Text = value.getPin();
              setCurrentStore(StorePfxFile, PfxFileTextBox.Text, PfxPasswordTextBox.Text);
              listCertificates(PfxCertificatesList);
              setSelectedCertificate(PfxCertificatesList, value);
              break;
            case StorePemKey:
              OpenPEM(value);
              break;
            case StorePpkFile:
              OpenPPK(value);
              break;
            case StorePublicKeyFile:
            case StorePublicKeyBlob:
              OpenPublicKey(value);
              break;
            case StoreSshPublicKeyBlob:
            case StoreSshPublicKeyFile:
              OpenSSH(value);
              break;
          }
        }
      }
      catch (Exception e)
      {
        // Any failure while reopening, such as a moved file or a wrong password, is shown to the
        // user rather than thrown to the caller.
        MessageBox.Show(this, e.Message, "Error Reloading Certificate", MessageBoxButtons.OK, MessageBoxIcon.Error);
      }   
    }
    
    private void onUsernameChanged()
    {
      string domain = System.Environment.UserDomainName;
      string name = System.Environment.UserName;
      if (domain.Length > 0)
      {
        CurrentUserLabel.Text = domain + "\\" + name;
      }
      else
        CurrentUserLabel.Text = name;
      // Reloads the user store list so it reflects the account now in effect.
      getStoreList(StoreUser, UserStoreCombo);
    }
    
    private void getStoreList(int aStoreType, ComboBox aComboBox)
    {
      // Cleared first because the FireStoreList callbacks append during the listing calls below.
      ArrayStores.Clear();
      aComboBox.Items.Clear();
      // Only StoreUser and StoreMachine run a listing; any other type leaves the combo empty.
      m_KR.SetStoreType(aStoreType);
      if (aStoreType == StoreUser) 
      {
        m_KR.ListUserStores();
      }
      else if (aStoreType == StoreMachine)
      {
        m_KR.ListMachineStores();
      }
      
      foreach (String cStore in ArrayStores)
      {
        aComboBox.Items.Add(cStore);
      }

      if (aComboBox.Items.Count > 0)
      {
        // Selecting index 0 in the freshly emptied combo raises SelectedIndexChanged, which lists
        // that store's certificates.
        aComboBox.SelectedIndex = 0;
      }
      ArrayStores.Clear();

    }
    
    /// <summary>
    /// Sets the type, password and name (as bytes) on the shared key store, so the next
    /// ListCertificates reads from this container.
    /// </summary>
    private void setCurrentStore(int aType, String aName, String aPassword)
    {
       m_KR.SetStoreType(aType);
       m_KR.SetStorePassword(aPassword);
       m_KR.SetStore(StringUtil.StringToBytes(aName));
    }
    
    private void onStoreSelectedChanged(System.Object sender, System.EventArgs e)
    {
      // System stores are opened with an empty password.
      setCurrentStore(StoreUser, (String)((ComboBox)sender).SelectedItem, "");
      listCertificates(UserCertificatesList);
    }
    
    private void onMachineStoreSelectedChanged(System.Object sender, System.EventArgs e)
    {
      setCurrentStore(StoreMachine, (String)((ComboBox)sender).SelectedItem, "");
      listCertificates(SystemCertificatesList);
    }
    
    private void listCertificates(ListView listView)
    {
      // Both the rows and mArrayCerts are reset, since FireCertList appends during
      // ListCertificates and older results would otherwise mix in.
      listView.Items.Clear();
      listView.Focus();
      
      mArrayCerts.Clear();
      m_KR.ListCertificates();
            
      foreach (KeyItem mcobj in mArrayCerts)
      {
          System.Windows.Forms.ListViewItem item = new System.Windows.Forms.ListViewItem();
          item.Text=mcobj.getName();
          item.SubItems.Add(mcobj.getIssuedBy());
          // A date in an unexpected format throws here and stops the rows that follow from being
          // added.
          item.SubItems.Add(DisplayIndependentDate(mcobj.getExpirationDate()));
          item.SubItems.Add(mcobj.getThumbprintMD5());
          // The KeyItem is kept in Tag so selection handlers can get it back from the row.
          item.Tag=mcobj;
          listView.Items.Add(item); 
      }
        mArrayCerts.Clear();     
      
      if (listView.Items.Count > 0)
      {
      // The first row is selected by default, so OK is enabled right after any non-empty listing.
      setSelectedCertificate(listView, (KeyItem)listView.Items[0].Tag);
      }
    }
    
    /// <summary>
    /// Runs on a mouse click in any of the three certificate lists. Besides storing the choice, it
    /// tells the key store which certificate is selected.
    /// </summary>
    private void onCertificateSelected(System.Object sender, System.EventArgs e)
    {
      if (sender is ListView && ((ListView)sender).SelectedItems.Count > 0)
      {
        currentCert=(KeyItem)((ListView)sender).SelectedItems[0].Tag;
        m_KR.SelectCertificate(currentCert);
        ClearButton.Enabled=OkButton.Enabled = true;
      }
    }
    
    private void setSelectedCertificate(ListView listView, KeyItem aCert)
    {
      // If no row matches, the list stays unselected and currentCert keeps its earlier value.
      listView.SelectedItems.Clear();
      listView.Focus();
      
      foreach (System.Windows.Forms.ListViewItem item in listView.Items)
      {
        KeyItem cur=(KeyItem)item.Tag;
        // Entries are matched by name and thumbprint, so certificates sharing a name are told
        // apart, and the first match is kept.
        if (StringUtil.StringEquals(aCert.getName(), cur.getName())
          && StringUtil.StringEquals(aCert.getThumbprintMD5(), cur.getThumbprintMD5()))
        {
          item.Selected=true;
          item.Focused=true;
          currentCert=cur;
          ClearButton.Enabled=OkButton.Enabled = true;
          break;
        }
      }
    }
    
    /// <summary>
    /// One handler serves the PFX Open button and every Browse button, told apart by sender. Any
    /// sender not named here is treated as the PEM Browse button.
    /// </summary>
    private void onOpenPFXClick(System.Object sender, System.EventArgs e)
    {
      if (sender == PfxOpenButton)
      {
        if (setFileNamePFX(PfxFileTextBox, "PFX Files (*.pfx;*.p12)|*.pfx;*.p12"))       
        {        
          try 
          {
            // Tries the password already typed first. Any failure opens the password prompt loop
            // instead.
            setCurrentStore(StorePfxFile, PfxFileTextBox.Text, PfxPasswordTextBox.Text);
            listCertificates(PfxCertificatesList);
          }
          catch (Exception) 
          {
            setPassword();
          }
        }
      }
      else if (sender == PublicKeyBrowseButton)
      {
        setFileNamePFX(PublicKeyFileTextBox, "Certificate Files (*.cer;*.der)|*.cer;*.der");        
      }    
      else if (sender == SshBrowseButton)
      {
        setFileNamePFX(SshFileTextBox, "SSH Public Key Files (*)|*");    
      }
      else if (sender == PpkBrowseButton)
      {
        setFileNamePFX(PpkFileTextBox, "PuTTY Private Key Files (*.ppk)|*.ppk");    
      }
      else if (sender == KeyBrowseButton)
      {
        setFileName(KeyFileTextBox, "All Files (*.*)|*.*|PFX Files (*.pfx;*.p12)|*.pfx;*.p12|PuTTY Private Key Files (*.ppk)|*.ppk|Private Key Files (*.pem;*.priv)|*.pem;*.priv", false);    
      }
      else if (hideAll)
      {
        // Private-key-only mode offers only private key extensions for PEM.
        setFileNamePFX(PemFileTextBox, "Private Key Files (*.pem;*.priv)|*.pem;*.priv");
      }
      else
      {
        setFileNamePFX(PemFileTextBox, "Public Key Files (*.pem;*.pub)|*.pem;*.pub|Private Key Files (*.priv)|*.priv");        
      }
    }
    
    private void setPassword()
    {
      PasswordPromptForm spwf = new PasswordPromptForm();
      bool userOkay = false;
      // Repeats until a listing with the entered password succeeds or the user cancels. Each
      // failed attempt shows the prompt again.
      while (!userOkay)
      {
        try
        {
          if (DialogResult.OK == spwf.ShowDialog(this))
          {
            setCurrentStore(StorePfxFile, PfxFileTextBox.Text, spwf.GetPassword());
            listCertificates(PfxCertificatesList);
            userOkay = true;
          }
          else
          {
            break;
          }
        }
        catch (Exception)
        {
          userOkay = false;
        }
      } //while
      // The working password is copied back only after a successful load. Assigning it does not
      // clear the list, because only the path box's handler does that.
      if (userOkay)
        PfxPasswordTextBox.Text=spwf.GetPassword();
      spwf.Dispose();      
    }
    
    private bool setFileNamePFX(TextBox aTextField, String aType)
    {
      return setFileName(aTextField, aType, true);
    }
    
    private bool setFileName(TextBox aTextField, String aType, bool appendAllFiles)
    {
      if (appendAllFiles)
      {
        // setFileNamePFX callers always get an "All Files" choice added after their own filter.
        KeyFileDialog.Filter=aType+"|All Files (*.*)|*.*";
      }
      // Returns true only when the user confirms a file, and only then is the target box updated.
      if (KeyFileDialog.ShowDialog() == DialogResult.OK)
      {
        aTextField.Text=KeyFileDialog.FileName;
        return true;
      }
      return false;
    }
    
    //handle actual changes
    private void OpenPEM(KeyItem theCert)
    {
      // Setting the path raises onPEMPathChanged, which resets the password and key text. That is
      // why both are filled in afterwards.
      PemFileTextBox.Text  = StringUtil.BytesToString(theCert.getCert());
      PemPasswordTextBox.Text = theCert.getPin();
      
      // The displayed text is the chain, followed on a new line by the X509 data when there is
      // any.
      PemKeyTextBox.Text = theCert.getChain();
      
      String x509B = StringUtil.BytesToString(theCert.getX509());
      if (x509B.Length > 0)
        PemKeyTextBox.Text += "\r\n" + x509B;
      currentCert = theCert;
      ClearButton.Enabled=OkButton.Enabled = true;
      
    }
    
    private void OpenPPK(KeyItem theCert)
    {
      // As in OpenPEM, the path is written first because onPPKPathChanged wipes the password and
      // key boxes.
      PpkFileTextBox.Text  = StringUtil.BytesToString(theCert.getCert());
      PpkPasswordTextBox.Text = theCert.getPin();
      
      PpkKeyTextBox.Text = theCert.getChain();
      String x509B = StringUtil.BytesToString(theCert.getX509());
      if (x509B.Length > 0)
        PpkKeyTextBox.Text += "\r\n" + x509B;
      currentCert = theCert;
      ClearButton.Enabled=OkButton.Enabled = true;
      
    }

    private void onPublicKeyDataChanged(System.Object sender, System.EventArgs e)
    {
      // ModifiedChanged fires when Modified turns true on the first user edit, and again when
      // OpenPublicKey resets it. Checking Modified ignores that second event.
      if (PublicKeyDataTextBox.Modified)
      {
        try
        {
          string data = PublicKeyDataTextBox.Text;
          if (data.Length == 0)
          {
            // Emptying the box clears the selection and disables OK and Clear.
            OpenPublicKey(null);
          }
          else
          {
            OpenPublicKey(new KeyItem(StringUtil.StringToBytes(data)));
          }
        }
        catch (Exception ex)
        {
          MessageBox.Show(this, ex.Message, "Error Parsing Public Key Data", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
      }
    }
    
    private void OpenPublicKey(KeyItem aKeyMaterial)
    {
      if (aKeyMaterial != null)
      {
        // Keys opened from a file show the path with the X509 data. Blob input shows its own bytes
        // with no path.
        if (aKeyMaterial.getKeyContainerType() == StorePublicKeyFile)
        {
          PublicKeyFileTextBox.Text=StringUtil.BytesToString(aKeyMaterial.getCert());
          PublicKeyDataTextBox.Text=StringUtil.BytesToString(aKeyMaterial.getX509());
        }
        else
        {
          PublicKeyFileTextBox.Text = "";
          PublicKeyDataTextBox.Text = StringUtil.BytesToString(aKeyMaterial.getCert());
        }
        ClearButton.Enabled=OkButton.Enabled = true;
      }
      else
      {
        ClearButton.Enabled=OkButton.Enabled = false;
      }
      // Reset so the next user edit raises ModifiedChanged again.
      PublicKeyDataTextBox.Modified = false;
      currentCert = aKeyMaterial;
    }

    /// <summary>
    /// Works like onPublicKeyDataChanged, but pasted text is wrapped as an SSH public key blob.
    /// </summary>
    private void onSSHKeyDataChanged(System.Object sender, System.EventArgs e)
    {
      if (SshKeyDataTextBox.Modified)
      {
        try
        {
          string data = SshKeyDataTextBox.Text;
          if (data.Length == 0)
          {
            OpenSSH(null);
          }
          else
          {
            OpenSSH(new KeyItem(StoreSshPublicKeyBlob, StringUtil.StringToBytes(data), "", "*"));
          }
        }
        catch (Exception ex)
        {
          MessageBox.Show(this, ex.Message, "Error Parsing SSH Public Key Data", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
      }
    }
    
    private void OpenSSH(KeyItem aKeyMaterial)
    {
      if (aKeyMaterial != null)
      {
        // The box is rewritten with the item's X509 data rather than left as typed.
        SshKeyDataTextBox.Text=StringUtil.BytesToString(aKeyMaterial.getX509());
        ClearButton.Enabled=OkButton.Enabled = true;
      }
      else
      {
        ClearButton.Enabled=OkButton.Enabled = false;
      }
      SshKeyDataTextBox.Modified = false;
      currentCert = aKeyMaterial;
    }
    
    private void OpenKey(KeyItem theCert)
    {
      int keyType = theCert.getKeyContainerType();
      // The path is written first because onOpenKeyPathChanged clears the password, format and
      // details boxes.
      KeyFileTextBox.Text=StringUtil.BytesToString(theCert.getCert());
      KeyPasswordTextBox.Text=theCert.getPin();
      
      // PFX results show a certificate summary; the other formats show the chain and X509 text as
      // in OpenPEM.
      if (keyType == StorePfxFile)
      {
        KeyDetailsTextBox.Text = String.Format("Certificate Details: \r\n  Subject: {0}\r\n  Issuer: {1}\r\n  Exp Date: {2}\r\n\r\nNote: If your PFX file contains multiple certificates use the PFX tab to select the desired certificate.", theCert.getName(), theCert.getIssuedBy(), theCert.getExpirationDate());
      }
      else
      {
        KeyDetailsTextBox.Text = theCert.getChain();
        String x509B = StringUtil.BytesToString(theCert.getX509());
        if (x509B.Length > 0)
          KeyDetailsTextBox.Text += "\r\n" + x509B;
      }

      // Only PFX, PEM and PPK set a format name. Any other detected kind leaves the box as the
      // path change left it.
      if (keyType == StorePfxFile)
      {
        KeyFormatTextBox.Text = "PFX";
      }
      else if (keyType == StorePemKey)
      {
        KeyFormatTextBox.Text = "PEM";
      }
      else if (keyType == StorePpkFile)
      {
        KeyFormatTextBox.Text = "PPK";
      }
      currentCert = theCert;
      ClearButton.Enabled=OkButton.Enabled = true;
    }
    
    
    //Events      
    private void onOpenClick(System.Object sender, System.EventArgs e)
    {
      // Each Open button builds a KeyItem from its path and password boxes. Load errors are shown
      // in a message box and the previous selection is kept.
      try
      {
        if (sender == PemOpenButton)
        {
          OpenPEM(new KeyItem(StorePemKey, PemFileTextBox.Text, PemPasswordTextBox.Text, "*"));
        }
        else if (sender == PpkOpenButton)
        {
          OpenPPK(new KeyItem(StorePpkFile, PpkFileTextBox.Text, PpkPasswordTextBox.Text, "*"));
        }
        else if (sender == PublicKeyOpenButton)
        {
          // Public key files use the path-only KeyItem constructor.
          OpenPublicKey(new KeyItem(PublicKeyFileTextBox.Text));
        }
        else if (sender == SshOpenButton)
        {
          OpenSSH(new KeyItem(StoreSshPublicKeyFile, SshFileTextBox.Text, "", "*"));
        }
        else if (sender == KeyOpenButton)
        {
          OpenKey(new KeyItem(StoreAutoDetect, KeyFileTextBox.Text, KeyPasswordTextBox.Text, "*"));
        }
      }
      catch (Exception ex)
      {
        MessageBox.Show(this, ex.Message, "Error Opening File", MessageBoxButtons.OK, MessageBoxIcon.Error);
      }
    }
    
    private void changeUserClick(System.Object sender, System.EventArgs e)
    {
      try
      {
        UserChangeForm putf = new UserChangeForm();
        putf.SetResourceManager(GetResourceManager());
        
        if (putf.ShowDialog(this) == System.Windows.Forms.DialogResult.OK)
        {
          // The account is switched only after the dialog returns OK, and the store list is then
          // reloaded.
          userManager.SetCurrentUser(putf.GetUserType(), putf.GetUsername());
          onUsernameChanged();
        }
      }
      catch (Exception ex)
      {      
        // On any failure the user manager's current user is cleared before the error is shown.
        userManager.ClearCurrentUser();
        
        MessageBox.Show(this, ex.Message, "Failed User Change", MessageBoxButtons.OK, MessageBoxIcon.Error);
      }
    }
    
    private void showPasswordClick(System.Object sender, System.EventArgs e)
    {
      if (sender == ShowPasswordCheck)
      {
        // Only the PFX password box is affected; the other password boxes stay masked.
        PfxPasswordTextBox.UseSystemPasswordChar = !ShowPasswordCheck.Checked;
      }
    }

    private void onPPKPathChanged(System.Object sender, System.EventArgs e)
    {
      // A new PPK path invalidates the old password and key text.
      PpkPasswordTextBox.ResetText();
      PpkKeyTextBox.ResetText();
    }
    
    private void onPEMPathChanged(System.Object sender, System.EventArgs e)
    {
      PemPasswordTextBox.ResetText();
      PemKeyTextBox.ResetText();
    }
    
    private void onPathChanged(System.Object sender, System.EventArgs e)
    {
      // A new PFX path invalidates the old password and the certificates listed from the old file.
      PfxPasswordTextBox.ResetText();
      PfxCertificatesList.Items.Clear();
    }
    
    private void onOpenKeyPathChanged(System.Object sender, System.EventArgs e)
    {
      // A new key path invalidates the old password, format and details.
      KeyPasswordTextBox.ResetText();
      KeyFormatTextBox.ResetText();
      KeyDetailsTextBox.ResetText();
    }

    /// <summary>
    /// Returns the resourceManager field, which changeUserClick passes on to the user change
    /// dialog.
    /// </summary>
    public System.Resources.ResourceManager GetResourceManager()
    {
      return resourceManager;
    }
  }
}  //namespace
