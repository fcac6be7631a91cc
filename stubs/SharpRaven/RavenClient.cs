// Stand-in for the SharpRaven client of the Sentry error-reporting service, which is not served
// here and is not reached from this program: it takes events and sends nothing.
using System;
using System.Collections.Generic;
using SharpRaven.Data;

namespace SharpRaven
{
    public class RavenClient
    {
        public RavenClient(string dsn)
        {
        }

        public IDictionary<string, string> Tags { get; } = new Dictionary<string, string>();

        /// <summary>Sends nothing; returns no event ID.</summary>
        public string Capture(SentryEvent sentryEvent)
        {
            return null;
        }
    }
}

namespace SharpRaven.Data
{
    public enum ErrorLevel
    {
        Info,
        Error
    }

    public class SentryEvent
    {
        public SentryEvent(string message)
        {
        }

        public SentryEvent(Exception exception)
        {
        }

        public ErrorLevel Level { get; set; }
    }
}
