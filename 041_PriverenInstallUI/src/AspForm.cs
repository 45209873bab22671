/*
 * Declares two COM-visible dual interfaces that script or native COM callers use to reach a
 * server-side form object and a translation import object. The code holds only signatures and has
 * no state or behavior of its own. Each member has a fixed dispatch ID, so late-bound callers
 * using IDispatch::Invoke reach it by number. Early-bound callers reach it through vtable slots
 * that follow declaration order. Parameters typed object marshal as VARIANTs, so callers can pass
 * any automation type in those positions.
 */
using System;
using System.Runtime.InteropServices;

namespace Priveren.InstallUI {
  /// <summary>
  /// The flags make the interface dual, so it is reachable both through IDispatch and directly
  /// through its vtable. They also make it non-extensible, so no members can be added to its
  /// dispatch surface at run time. The Guid is the interface ID that clients bind to, so changing
  /// it leaves existing clients unable to find the interface.
  /// </summary>
  [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible), Guid("DB8031B2-A108-4768-A1D4-EA1E28CEA7F2")]
  public interface IAspForm {
    /// <summary>
    /// Dispatch IDs are the contract for late-bound callers. Renumbering a member, or giving its
    /// number to another member, sends calls bound to the old value to the wrong place. The
    /// numbering has gaps, such as 38 to 50 and 69 to 80, which COM allows; a new member should
    /// take a number that is not in use.
    /// </summary>
    [DispId(1)]
      void StartForm(bool bUseGetInsteadOfPost, object sHtmlStyle);
    [DispId(2)]
      void EndForm();
    [DispId(3)]
      object get_GetValueAsString(string sLongVariableName, object bTrimSpaces);
    [DispId(4)]
      void SetValue(string sControlName, object sValue);
    /// <summary>
    /// IsPostBack has only a getter, so the interface exposes no way to assign it.
    /// </summary>
    [DispId(5)]
      bool IsPostBack { get; }
    [DispId(6)]
      object get_GetViewState(string sName);
    [DispId(7)]
      object get_GetGlobalViewState(string sName);
    [DispId(8)]
      void SetViewState(string sName, object newVal);
    [DispId(9)]
      void SetGlobalViewState(string sName, object newVal);
    [DispId(10)]
      void AddEdit(string sControlName, bool bAutoPostback, int nMaxText, string sStyleHtml);
    [DispId(11)]
      void AddPassword(string sControlName, bool bAutoPostback, int nMaxText, string sStyleHtml);
    [DispId(12)]
      void AddMultiLineEdit(string sControlName, bool bAutoPostback, int nMaxText, string sStyleHtml);
    [DispId(13)]
      void AddLabel(string sControlName, string sText, string sStyleHtml);
    [DispId(14)]
      void AddRadioButtonWithLabel(string sControlName, string sRadioGroupName, bool bAutoPostback, string sLabel, string sStyleHtml);
    [DispId(15)]
      void AddCheckBoxWithLabel(string sControlName, bool bAutoPostback, string sLabel, string sStyleHtml);
    [DispId(16)]
      bool get_IsCheckBoxChecked(string sControlName);
    [DispId(17)]
      void SetCheckBox(string sControlName, bool bChecked);
    [DispId(18)]
      void StartCombo(string sControlName, bool bAutoPostback, string sStyleHtml);
    [DispId(19)]
      void AddComboItem(string sText, string sValue, bool bDefaultItem, string sStyleHtml);
    [DispId(20)]
      void StartComboGroup(string sText, string sStyleHtml);
    [DispId(21)]
      void EndComboGroup();
    [DispId(22)]
      void EndCombo();
    [DispId(23)]
      void AddButton(string sControlName, string sButtonText, string sStyleHtml);
    [DispId(24)]
      void AddLinkButton(string sControlName, string sArgument, string sButtonText, string sStyleHtml);
    [DispId(25)]
      void AddHiddenFormField(string sControlName);
    [DispId(26)]
      void StartLinkButton(string sControlName, string sArgument);
    [DispId(27)]
      void EndLinkButton();
    [DispId(28)]
      void ShowModalDialog(string sDialogUrl);
    [DispId(29)]
      object get_GetDialogInParam(string sName);
    [DispId(30)]
      void SetDialogInParam(string sName, object sValue);
    [DispId(31)]
      void SetDialogOutParam(string sName, object sValue);
    [DispId(32)]
      object get_GetDialogOutParam(string sName);
    [DispId(33)]
      void CloseDialog(bool bSuccessful);
    [DispId(34)]
      void AddDialogOkHandler(string sPageName, object pFunction);
    [DispId(35)]
      void AddDialogCancelledHandler(string sPageName, object pFunction);
    [DispId(36)]
      void StartDialog(string sTitle, string sStyleHtml);
    [DispId(37)]
      void EndDialog();
    [DispId(38)]
      void ShowNextPage(string sPageUrl, bool bPreserveFormState);
    /// <summary>
    /// Handler arguments such as oFunction are untyped VARIANTs, so this signature does not fix
    /// what shape of object is accepted.
    /// </summary>
    [DispId(50)]
      void AddButtonHandler(string sControlName, object oFunction);
    [DispId(51)]
      void AddMenuHandler(string sMenuItem, object pFunction);
    [DispId(52)]
      void SetError(string sErrorMessage, object sControlID, object sLabelID);
    [DispId(53)]
      void Trace(object sText);
    [DispId(54)]
      void Initialize(string sFormName, int nTranslationLanguageID, object pTranslate, string sApplicationRoot);
    /// <summary>
    /// All four arguments are typed object, so any COM object can be passed without a compile-time
    /// type check on either side.
    /// </summary>
    [DispId(55)]
     void AttachToPage(object pServer, object pRequest, object pResponse, object pSession);
    [DispId(56)]
      void DeclareFormVariable(string sControlName);
    [DispId(57)]
      string get_AddButtonAsString(string sControlName, string sButtonText, string sStyleHtml);
    [DispId(58)]
      string get_AddEditAsString(string sControlName, bool bAutoPostback, int nMaxText, string sStyleHtml);
    [DispId(59)]
      object get_GetValue(string sLongVariableName);
    [DispId(60)]
      bool IsSelfPost { get; }
    [DispId(61)]
      string get_StartComboAsString(string sControlName, bool bAutoPostback, string sStyleHtml);
    /// <summary>
    /// EndComboAsString takes no arguments, so it can be declared as a read-only property rather
    /// than as a get_ method like the parameterized AsString members.
    /// </summary>
    [DispId(62)]
      string EndComboAsString { get; }
    [DispId(63)]
      string get_AddComboItemAsString(string sText, string sValue, bool bDefaultItem, string sStyleHtml);
    [DispId(64)]
      string get_StartComboGroupAsString(string sText, string sStyleHtml);
    [DispId(65)]
      string EndComboGroupAsString { get; }
    [DispId(66)]
      string get_AddMultiLineEditAsString(string sControlName, bool bAutoPostback, int nMaxText, string sStyleHtml);
    [DispId(67)]
      string get_AddLinkButtonAsString(string sControlName, string sArgument, string sButtonText, string sStyleHtml);
    [DispId(68)]
      string get_AddRadioButtonAsString(string sControlName, string sRadioGroupName, bool bAutoPostback, string sStyleHtml);
    [DispId(69)]
      string get_AddLabelAsString(string sControlName, string sText, string sStyleHtml);
    [DispId(80)]
      bool get_ButtonPressed(string sControlName);
    [DispId(81)]
      string GetCurrentFormName { get; }
    [DispId(82)]
      bool get_IsDialogClosing(string sPageName);
    [DispId(83)]
      string get_StartDialogAsString(string sTitle, string sStyleHtml);
    [DispId(84)]
      string EndDialogAsString { get; }
    [DispId(85)]
      string get_AddHiddenFormFieldAsString(string sControlName);
    [DispId(86)]
      string get_GetFormVariableName(string sControlName);
    [DispId(87)]
      string get_AddPasswordAsString(string sControlName, bool bAutoPostback, int nMaxText, string sStyleHtml);
    [DispId(88)]
      bool get_MenuSelected(string sMenuItem);
    [DispId(89)]
      string GetError { get; }
    [DispId(90)]
      string get_Translate(string sControlName, string sEnglishTranslation, object oPercent1, object oPercent2, object oPercent3, object oPercent4, object oPercent5);
    [DispId(91)]
      string get_TranslateEx(string sControlName, object oPercent1, object oPercent2, object oPercent3, object oPercent4, object oPercent5);
    [DispId(92)]
      void DeclareTranslation(string sControlName, string sEnglishTranslation);
    [DispId(93)]
      string get_AddRadioButtonWithLabelAsString(string sRadioGroupName, string sValue, bool bAutoPostback, string sLabel, string sStyleHtml);
    [DispId(94)]
      string get_AddCheckBoxAsString(string sControlName, bool bAutoPostback, string sStyleHtml);
    [DispId(95)]
      void AddCheckBox(string sControlName, bool bAutoPostback, string sStyleHtml);
    [DispId(96)]
      string get_AddCheckBoxWithLabelAsString(string sControlName, bool bAutoPostback, string sLabel, string sStyleHtml);
    [DispId(97)]
      void AddRadioButton(string sRadioGroupName, string sValue, bool bAutoPostback, string sStyleHtml);
    [DispId(98)]
      bool get_IsDialogCancelled(string sPageName);
    [DispId(99)]
      bool get_IsDialogOk(string sPageName);
    [DispId(100)]
      void SetDialogHelpTopic(string sUrl);
    /// <summary>
    /// The argument is an object rather than a string, so the call accepts a VARIANT of any type,
    /// including an empty or null one, and leaves its handling to the implementation.
    /// </summary>
    [DispId(110)]
      bool get_IsBlankString(object sString);
    [DispId(111)]
      object get_GetValueAsLong(string sControlName);
    [DispId(112)]
      void CloseDialogWithError(string sError);
    [DispId(113)]
      string get_AddSpacerAsString(object nHeight);
    [DispId(114)]
      void AddSpacer(object nHeight);
    [DispId(115)]
      void AddAccelerator(string sControlName, string sChar);
    [DispId(116)]
      int GetBrowserType { get; }
    [DispId(117)]
      bool get_IsRadioButtonSelected(string sControlName, string sRadioGroupName);
    [DispId(118)]
      void SelectRadioButton(string sControlName, string sRadioGroupName);
    [DispId(119)]
      void DisableTranslation();
    [DispId(130)]
      void EnableTranslation();
    [DispId(131)]
      void AddKeyDownHandler(int nChar, int nKeyModifierMask, object pFunction);
    [DispId(132)]
      string GenerateGuid { get; }
    [DispId(133)]
      void EndPageWithError(string sError);
    [DispId(134)]
      string get_GetTranslationNameFromPathName(string sPageName);
    [DispId(135)]
      void SetCurrentFormName(string sFormName);
    [DispId(136)]
      object get_GetFormVariableNames(string sRegExp);
    [DispId(137)]
      string get_MakeTempFile(string sDirectory, string sExtension);
    [DispId(138)]
      string get_TranslateHelpTopic(string sHelpTopic);
    [DispId(139)]
      void SetHelpTopic(string sUrl);
    [DispId(150)]
      string GetHelpTopic { get; }
    [DispId(151)]
      void ReloadTranslationCache();
    [DispId(152)]
      object ImportFromXliff(object nTranslationLanguageID, string sXliff);
    [DispId(153)]
      string get_GetRfc1867Filename(string sControlName);
    [DispId(154)]
      object get_GetRfc1867Data(string sControlName);
    [DispId(155)]
      string get_GetRfc1867DataAsString(string sControlName);
    [DispId(156)]
     void OperationIsSafeForRefresh();
    [DispId(157)]
      bool IsRefresh { get; }
    /// <summary>
    /// nWebUserID and nTimeoutSeconds are unsigned 32-bit values. A C# caller therefore cannot pass
    /// a negative value without an explicit cast.
    /// </summary>
    [DispId(158)]
      void SetProperty(uint nWebUserID, string sName, object oValue, uint nTimeoutSeconds);
    /// <summary>
    /// Keep new members after this one. Inserting a member earlier shifts the vtable slots of every
    /// member below it and breaks early-bound clients built against the current layout.
    /// </summary>
    [DispId(159)]
      object get_GetProperty(uint nWebUserID, string sName);
  }

  /// <summary>
  /// This is a separate dual interface with its own interface ID. The attributes appear in a
  /// different order from those on IAspForm but mean the same thing. Its dispatch IDs are scoped to
  /// this interface, so DispId 1 here does not clash with DispId 1 on IAspForm.
  /// </summary>
  [Guid("10806014-A422-4D98-B739-B7F4AE746898"), TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible)]
  public interface ICoreAspTranslate {
    /// <summary>
    /// Same parameter and return types as IAspForm.ImportFromXliff (DispId 152), though the string
    /// parameter has a different name. COM binding depends on position and type, not on parameter
    /// names.
    /// </summary>
    [DispId(1)]
      object ImportFromXliff(object nTranslationLanguageID, string sName);
  }
}
