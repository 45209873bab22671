/*
 * Session held in memory as a string-keyed dictionary with a sliding expiry on the local clock.
 * The timeout in minutes is fixed at construction, and each ResetExpireTime sets expiry that many
 * minutes from now. Missing keys read as null from GetObject and as an empty string from GetValue.
 */
using ValvoVex.DMZ.Core.Session;
using System;
using System.Collections.Generic;

namespace ValvoVex.DMZ.WebApi.Auth.Session
{
    public class WebApiSessionWrapper : ISession
    {
        private readonly Dictionary<string, object> _data;
        private DateTime _expireTime;

        public WebApiSessionWrapper(string sessionId, int sessionTimeoutMins)
        {
            SessionId = sessionId;
            this.SessionTimeout = sessionTimeoutMins;
            _data = new Dictionary<string, object>();
            ResetExpireTime();
        }

        public void ResetExpireTime()
        {
            // Example: with a 20-minute timeout, a reset at 10:00 sets expiry to 10:20, and
            // IsExpired is true from 10:20 on.
            _expireTime = DateTime.Now.AddMinutes(this.SessionTimeout);
        }

        public string SessionId { get; }
        public int ItemCount => _data.Count;
        public bool IsAuthenticated
        {
            get
            {
                var val = GetValue("MyUsername");
                // The comparison with "Anonymous" is case-sensitive, so any other spelling counts
                // as authenticated.
                return !string.IsNullOrEmpty(val) && !val.Equals("Anonymous");
            }
        }

        public int SessionTimeout { get; }
        public bool IsExpired => (_expireTime - DateTime.Now).TotalMinutes <= 0;

        public string GetValue(string key)
        {
            var val = GetObject(key);
            return val == null ? string.Empty : val.ToString();
        }

        public object GetObject(string key)
        {
            if (!_data.ContainsKey(key))
            {
                return null;
            }

            return _data[key];
        }

        public void SetValue(string key, object val)
        {
            if (_data.ContainsKey(key))
            {
                _data[key] = val;
            }
            else
            {
                _data.Add(key, val);
            }
        }

        public void RemoveValue(string key)
        {
            if (_data.ContainsKey(key))
            {
                _data.Remove(key);
            }
        }

        public void Clear()
        {
            _data.Clear();
        }

        /// <summary>
        /// Abandon only clears stored values; the id and expiry are unchanged.
        /// </summary>
        public void Abandon()
        {
            Clear();
        }
    }
}
