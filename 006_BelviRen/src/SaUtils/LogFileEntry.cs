/*
 * Holds one log message with the subassembly name, a tag and the local time when the entry was
 * created.
 */
using System;

namespace BelviRen.SaUtils
{
    public class LogFileEntry
    {
        public LogFileEntry()
        {
            // Every constructor chains here, so the timestamp always records when the entry was
            // created. It is read-only afterwards.
            this._TimeStamp = DateTime.Now;
        }

        public LogFileEntry(string message, string subassemblyName, string uniqueIdTag)
            : this()
        {
            this.Message = message;
            this.SubassemblyName = subassemblyName;
            this.UniqueIdTag = uniqueIdTag;
        }

        /// <summary>
        /// A null subassembly is recorded with an empty name.
        /// </summary>
        public LogFileEntry(string message, Subassembly sa, string uniqueIdTag)
            : this(message, sa != null ? sa.Name : string.Empty, uniqueIdTag)
        {
        }

        public string Message { get; set; }
        public string UniqueIdTag { get; set; }
        public string SubassemblyName { get; set; }

        private DateTime _TimeStamp;
        public DateTime TimeStamp { get { return this._TimeStamp; } }

        /// <summary>
        /// Returns only the message; the timestamp, subassembly name and tag are not included.
        /// </summary>
        public override string ToString()
        {
            string presentableString = string.Empty;

            return string.Format("{0}{1}", presentableString, this.Message);
        }
    }
}
