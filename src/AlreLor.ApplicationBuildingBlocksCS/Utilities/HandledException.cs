using System;

namespace AlreLor.Utilities
{
    /// <summary>
    /// Base Exception class that indicates an Exception was handled and already tracked by Application code.
    /// This prevents Exception handlers from attempting to track these Exceptions again (meaning the developer
    /// already made a conscious decision to track).
    /// </summary>
    public class HandledException : Exception
    {
        /// <summary>
        /// The Exception Message as HandledExceptionMessage: OrigMessage
        /// </summary>
        public const string HandledExceptionIndicator = "[APPLICATION HANDLED EXCEPTION]: ";

        /// <summary>
        /// Internal Exception Constructor to Wrap the original exception and indicate that it was handled by a developer
        /// </summary>
        /// <param name="ex">Original Exception Object</param>
        public HandledException(Exception ex)
            : base(HandledExceptionIndicator  + ex.Message, ex)
        { }
    }



}
