using System;

namespace TaskManagerObjects
{
    /// <summary>
    /// Class that describes a task with properties about that task
    /// </summary>
    public class Task
    {
        #region fields
        /// <summary>
        /// String id of the task
        /// </summary>
        string myId;
        /// <summary>
        /// DateTime time the task starts
        /// </summary>
        DateTime myStart;
        /// <summary>
        /// No check ties the end to the start, so an end earlier than MyStart is stored as given;
        /// callers that need an ordered range must check it themselves.
        /// </summary>
        DateTime myEnd;
        /// <summary>
        /// Owner and calendar ids are plain strings with no lookup or validation here, so null,
        /// empty or unknown ids are accepted.
        /// </summary>
        string myOwnerId;
        string myCalendarId;
        string mySubject;
        string myDescription;
        #endregion

        #region Properties

        /// <summary>
        /// Setters store values unchanged with no null or format checks, so every property may be
        /// null or default until assigned.
        /// </summary>
        public string MyId 
        { 
            get { return myId; }
            set { myId = value; }
        }
        
        /// <summary>
        /// The time the task starts
        /// </summary>
        public DateTime MyStart 
        { 
            get { return myStart; } 
            set { myStart = value; }
        }
        public DateTime MyEnd
        {
            get { return myEnd; }
            set { myEnd = value; }
        }
        public string MyOwnerId
        {
            get { return myOwnerId; }
            set { myOwnerId = value; }
        }
        public string MyCalendarId
        {
            get { return myCalendarId; }
            set { myCalendarId = value; }
        }
        public string MySubject       
        { 
            get { return mySubject; } 

            set { mySubject = value; }
        }
        public string MyDescription       
        { 
            get { return myDescription; }

            set { myDescription = value; }
        }
        #endregion
    }
}
