/*
 * Declares an empty internal OutlookAddin class with only a parameterless constructor.
 */
using System.Windows.Forms;
using NetOffice;
using NetOffice.Tools;
using NetOffice.OfficeApi;

namespace Fenvirel.xlMessenger.OutlookAddin
{
    internal class OutlookAddin
    {
        internal OutlookAddin()
        {
        }
    }
}
