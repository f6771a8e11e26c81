/*
 * Event data that hands a column-variable map, missing-value replacements and exclusion lists to a
 * handler, which can write results into Values and flag ReadCancelled for the raiser to read back.
 */
using System;
using System.Collections.Generic;

namespace Fenvirel.xlMessenger.UI
{
    public class ReadColumnVarsEventArgs : EventArgs
    {
        private bool cancelled;
        private Dictionary<string, string[]> variables;
        /// <summary>
        /// Keys are string arrays, so the default comparer matches them by reference: a lookup only
        /// finds an entry through the same array instance, not an equal copy.
        /// </summary>
        private Dictionary<string[], string> values;
        private Dictionary<string, string> misrep;
        private List<string[]> exludes;

        /// <summary>
        /// The arguments are stored as given, not copied, so changes made through either side are
        /// seen by both.
        /// </summary>
        public ReadColumnVarsEventArgs(Dictionary<string, string[]> vars,
            Dictionary<string, string> misrep, List<string[]> exludes)
        {
            variables = vars;
            this.misrep = misrep;
            this.exludes = exludes;
            // Values starts empty rather than null, so it can be read or filled before any setter
            // runs.
            this.values = new Dictionary<string[], string>();
        }

        public Dictionary<string, string> MissingReplacements
        {
            get { return misrep; }
        }

        public List<string[]> Exclusions
        {
            get { return exludes; }
        }

        public Dictionary<string, string[]> Variables
        {
            get { return variables; }
        }

        public Dictionary<string[], string> Values
        {
            set { this.values = value; }
            get { return values; }
        }

        /// <summary>
        /// Stays false unless a handler sets it.
        /// </summary>
        public bool ReadCancelled
        {
            set { cancelled = value; }
            get { return cancelled; }
        }
    }

}
