/*
 * Keeps process-wide static state: the authentication profile shared by callers, and the
 * application name, which defaults to "xlMessenger" and can be replaced through the write-only
 * CustomAppName.
 */
using System.Windows.Forms;

using Fenvirel.Notify.Compose;
using Fenvirel.Notify.Store;


namespace Fenvirel.xlMessenger.UI
{
    class Global
    {
        private static string appName = "xlMessenger";
        private static AuthProfile authProfile = null;
        

        #region Custom Types

        public static AuthProfile AuthProfile
        {
            get { return authProfile; }
            set { authProfile = value; }
        }

        public static string CustomAppName
        {
            set { appName = value; }
        }

        public static string AppName
        {
            get { return appName; }
        }

        #endregion
    }
}
