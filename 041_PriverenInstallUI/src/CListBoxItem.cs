/*
 * Holds an ID and display-text pair for a list item. The pair is built either from two strings or
 * by splitting one string on a separator. The static methods return the names of the two
 * properties as strings.
 */
using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    class CListBoxItem
    {
        private String strID;
        private String strDisplay;

        public CListBoxItem(String strItemID, String strItemDisplay)
        {
            // A null or empty ID becomes "NoID". The display text is kept exactly as given, even
            // when it is null.
            if (String.IsNullOrEmpty(strItemID) == true)
            {
                strItemID = "NoID";
            }
            strID = strItemID;
            strDisplay = strItemDisplay;
        }

        public CListBoxItem(String strItemIDAndDisplay, char cSeparator)
        {
            if (String.IsNullOrEmpty(strItemIDAndDisplay) == true)
            {
                strItemIDAndDisplay = "NoID";
            }
            String[] arrStrings = strItemIDAndDisplay.Split(new char[] {cSeparator});
            // Only the first two parts are used. With '|', "a|b|c" gives ID "a" and Display "b". A
            // string with no separator uses the whole string for both.
            if (arrStrings.Length == 1)
            {
                strID = arrStrings[0];
                strDisplay = arrStrings[0];
            }
            else
            {
                strID = arrStrings[0];
                strDisplay = arrStrings[1];
            }
        }

        public String ID
        {
            get { return strID; }
        }

        public String Display
        {
            get { return strDisplay; }
        }

        public static String GetIDMember()
        {
            return "ID";
        }

        public static String GetDisplayMember()
        {
            return "Display";
        }
    }
}
