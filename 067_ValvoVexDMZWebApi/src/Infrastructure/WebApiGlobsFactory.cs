/*
 * Builds and caches one SILGlobals for the current request context. SetParams stores the request,
 * response, session and application state and discards any cached globals. GetGlobals builds the
 * globals from those stored values on its first call and returns the same instance afterwards, and
 * Dispose cleans them up. SetParams should therefore run before GetGlobals, or the globals are
 * built from null values. When globals are built, MapSession can sign the session's stored user
 * in, or sign in as a guest.
 */
using System;
using System.Web;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Session;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
  public class WebApiGlobsFactory : IGlobsFactory, IDisposable
  {
    private readonly IApplicationLogger _logger;

    /// <summary>
    /// Request context captured by SetParams; it is read only when GetGlobals next builds the
    /// globals.
    /// </summary>
    private HttpRequestBase _req;
    private HttpResponseBase _resp;
    private ISession _sess;
    private HttpApplicationStateBase _appState;
    private SILGlobals _globs;

    public WebApiGlobsFactory(IApplicationLogger logger)
    {
      _logger = logger;
    }

    public void SetParams(
      HttpRequestBase req, HttpResponseBase resp, ISession sess, HttpApplicationStateBase appState)
    {
      _req = req;
      _resp = resp;
      _sess = sess;
      _appState = appState;

      // Discarding the old globals makes the next GetGlobals build from the new parameters instead
      // of returning stale state.
      CleanGlobalsIfExists();
    }

    private void CleanGlobalsIfExists()
    {
      if (_globs != null)
      {
        _globs.CleanupVariables();
        _globs = null;
      }
    }

    /// <summary>
    /// mapSession matters only on the call that builds the globals; later calls return the cached
    /// instance whatever the flag.
    /// </summary>
    public SILGlobals GetGlobals(bool mapSession = true)
    {
      if (_globs == null)
      {
        _globs = new SILGlobals();
        _globs.InitGlobals(_req, _resp, _sess, _appState, _logger);
        _globs.InitVariables(true);
        _globs.GetOrgID("");

        // Without a request, the request type, incoming agent info and start-of-request log lines
        // are skipped.
        if (_req != null)
        {
          _globs.RequestType = 30;
          _globs.GetIncomingAgentInfo();

          _globs.objDebug.Log(LogLev.INFO,
                              "-------------------- WebAPI request starting --------------------");
          _globs.objDebug.Log(LogLev.INFO, $"Request: {_req.HttpMethod} {_req.Url?.AbsolutePath}");
        }

        MapSession(mapSession);
      }

      return _globs;
    }

    private void MapSession(bool mapSession)
    {
      if (!mapSession)
      {
        return;
      }

      var myUsername = _globs.objSession.GetValue("MyUsername");
      var myPackageAccessCode = _globs.objSession.GetValue("MyPkgAccessCode");

      // LookupActiveSession receives OrgID and the package access code by reference and may change
      // them.
      var proxyUser = _globs.objUser.LookupActiveSession(
        myUsername, _globs.objSession.SessionId, ref _globs.OrgID, ref myPackageAccessCode);

      // A named user who is neither anonymous nor a guest is acted as. On success the session
      // keeps that username; on failure it is removed from the session.
      if (proxyUser != "Anonymous" && proxyUser != "Guest" && !string.IsNullOrEmpty(proxyUser))
      {
        // addAuditTrail is 0 when the session marks the call as coming from the web app, and 1
        // otherwise.
        var addAuditTrail = _globs.objSession.GetValue("IsFromWebApp").StrToBool() ? 0 : 1;

        if (_globs.objUser.ActAs(proxyUser, "", 6, addAuditTrail))
        {
          _globs.objSession.SetValue("MyUsername", proxyUser);
        }
        else
        {
          _globs.objSession.RemoveValue("MyUsername");
        }
      }
      else if (proxyUser == "Guest")
      {
        var guestEmail = _globs.objSession.GetValue("MyEmail");
        // OrgID must hold an integer here, or int.Parse throws.
        _globs.objUser.ActAsGuestInInst(int.Parse(_globs.OrgID), guestEmail, false);
      }
    }

    /// <summary>
    /// Runs the same cleanup as SetParams so that cached globals do not outlive the factory.
    /// </summary>
    public void Dispose()
    {
      CleanGlobalsIfExists();
    }
  }
}
