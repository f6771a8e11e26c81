/*
 * Carries the inputs and results of a column-variable read through an event: the constructor keeps
 * the caller's variable map, missing-value replacements, exclusion rows and ignore-missing flag,
 * and starts an empty Values map that handlers fill or replace, while ReadCancelled reports a
 * stop.
 */
using System;
using System.Collections.Generic;

namespace Fenvirel.xlMessenger.UI.Messaging.SMS
{
    public class ReadColumnVariablesEventArgs : EventArgs
    {
        private Boolean cancelled;
        private Dictionary<String, String[]> variables;
        private Dictionary<String, String[]> values;
        private List<String[]> exludes;
        private Dictionary<String, String> misrep;
        /// <summary>
        /// Starts as true, but the constructor always overwrites it with the passed flag.
        /// </summary>
        private Boolean _ignoreMissing = true;

        public ReadColumnVariablesEventArgs(Dictionary<String, String[]> vars, bool ignoreMissing, Dictionary<String, String> misrep, List<String[]> exludes)
        {
            variables = vars;
            this.misrep = misrep;
            this.exludes = exludes;
            this._ignoreMissing = ignoreMissing;
            // Values starts empty rather than null, so handlers can add entries straight away.
            values = new Dictionary<string, string[]>();
        }

        /// <summary>
        /// Returns the caller's own dictionary, not a copy, so edits here reach the caller.
        /// </summary>
        public Dictionary<string, string> MissingReplacements
        {
            get { return misrep; }
        }
        public List<String[]> Exlusions
        {
            get { return exludes; }
        }
        public Dictionary<string, string[]> Variables
        {
            get { return variables; }
        }
        public Dictionary<String, String[]> Values
        {
            get { return values; }
            set { values = value; }
        }
        /// <summary>
        /// Stays false unless a handler sets it.
        /// </summary>
        public Boolean ReadCancelled
        {
            get { return cancelled; }
            set { cancelled = value; }
        }
    }
}
