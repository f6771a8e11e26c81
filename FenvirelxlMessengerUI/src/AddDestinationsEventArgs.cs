/*
 * Event data carrying a list of destination strings and a list of rejected entries as string
 * arrays. Both lists start empty.
 */
using System;
using System.Collections.Generic;

namespace Fenvirel.xlMessenger.UI {
    public class AddDestinationsEventArgs : EventArgs {
        private List<String> dests;
        private List<String[]> rejected;

        public AddDestinationsEventArgs() {
            dests = new List<string>();
            rejected = new List<string[]>();
        }

        public List<String> Destinations {
            get { return dests; }
            // Assigning null is ignored and keeps the current list, so Destinations is never null.
            // Rejected has no such check and accepts null.
            set {
                if (value == null) return;
                dests = value;
            }
        }

        public List<String[]> Rejected {
            get { return rejected; }
            set { rejected = value; }
        }
    }
}
