/*
 * Checks that a UNC share can be reached with the given credentials by mounting it through
 * MountUtility and then unmounting it. The result depends only on the mount: once it succeeds,
 * RunTest returns true, and unmount errors are swallowed so they cannot change the outcome.
 */
using System;
using ValvoVex.DMZ.Core.Win32;

namespace ValvoVex.DMZ.ConfigTool
{
    class ConfigTestUNC : IConfigTest
    {
        public ConfigTestUNC(string path, string username, string password, string beginMessage)
        {
            _path = path;
            _username = username;
            _password = password;
            BeginMessage = beginMessage;
        }
        public string BeginMessage { get; }
        public string EndMessage { get; private set; }
        public bool RunTest()
        {
            bool rc = false;
            try
            {
                MountUtility.MountShare(_path, _username, _password);
                rc = true;
                EndMessage = "UNC tested successfully!";
                // try unmount in case it was already mounted,
                // but ignore all errors here.
                try
                {
                    MountUtility.UnmountShare(_path);
                }
                catch (Exception)
                {
                }
            }
            catch (Exception e)
            {
                // This runs when mounting throws, so rc stays false and the exception message is
                // kept in EndMessage.
                EndMessage = "UNC test failed!  " + e.Message;
            }
            return rc;
        }

        private string _path;
        private string _username;
        private string _password;
    }
}
