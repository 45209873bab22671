using System;

namespace ValvoVex.DMZ.Core.Session
{
    /// <summary>
    /// Abstract session interface
    /// </summary>
    public interface ISession
    {
        /// <summary>
        /// Return the session id
        /// </summary>
        string SessionId { get; }

        /// <summary>
        /// Number of items stored in the session
        /// </summary>
        int ItemCount { get; }

        /// <summary>
        /// True if this session has been authenticated
        /// </summary>
        bool IsAuthenticated { get; }

        /// <summary>
        /// True if the timeout value of the session has been exeeded
        /// </summary>
        bool IsExpired { get; }
        
        /// <summary>
        /// Gets the period of time after which the session expires.
        /// </summary>
        int SessionTimeout { get; }

        /// <summary>
        /// Retrieves a string value from session if it exists
        /// </summary>
        /// <param name="key">Session key name</param>
        /// <returns>String content of session value</returns>
        string GetValue(string key);

        /// <summary>
        /// Retrieves an object from session
        /// </summary>
        /// <param name="key">Session key name</param>
        /// <returns>Content of session object</returns>
        object GetObject(string key);

        /// <summary>
        /// Sets a value in the session
        /// </summary>
        /// <param name="key">Session key name</param>
        /// <param name="val">Value to be set</param>
        void SetValue(string key, object val);

        /// <summary>
        /// Removes a value from the session
        /// </summary>
        /// <param name="key">Session key name</param>
        void RemoveValue(string key);

        /// <summary>
        /// Clears the session
        /// </summary>
        void Clear();

        /// <summary>
        /// Completely erases the session
        /// </summary>
        void Abandon();
    }
}
