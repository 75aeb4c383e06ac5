/*
 * A session map keyed by session id that several threads can use at once, with lookup by id or by
 * name. Single operations go through the synchronized Hashtable wrapper, and steps that check and
 * then change the map lock its SyncRoot so nothing else changes the map in between.
 */
using System;
using System.Collections;

namespace VelveMex.CommunicationLayer
{
	/// <summary>
	/// A synchronized collection of sessions keyed by session id.
	/// </summary>
	public class SessionCollection : IEnumerable
	{
		private Hashtable sessions;

		public object SyncRoot{get{return sessions.SyncRoot;}}

		public SessionCollection()
		{
			sessions = Hashtable.Synchronized(new Hashtable());
		}
		
		public void AddSession(ISession session)
		{	
			lock(this.sessions.SyncRoot)
			{
				// A session whose id is already present is skipped without error, since
				// Hashtable.Add would throw on a duplicate key.
				if(!this.ContainsSession(session.SessionId))
				{
					this.sessions.Add(session.SessionId, session);
				}
			}			
		}
		
		public void AddSessions(SessionCollection sessionCollection)
		{
			foreach(ISession session in sessionCollection)
			{
				this.AddSession( session );
			}
		}
		
		public void ClearSessions()
		{
			this.sessions.Clear();
		}

		public void RemoveSession(Guid sessionId)
		{
			lock(this.sessions.SyncRoot)
			{
				if(this.ContainsSession(sessionId))
				{
					this.sessions.Remove(sessionId);
				}
			}
		}		
		
		public void RemoveSession(ISession session)
		{
			this.RemoveSession(session.SessionId);
		}

		public bool ContainsSession(ISession session)
		{
			return ContainsSession(session.SessionId);
		}

		public bool ContainsSession(Guid sessionId)
		{
			return this.sessions.ContainsKey(sessionId);
		}		

		public ICollection GetSessions()
		{
			return this.sessions.Values;
		}

		/// <summary>
		/// Enumerating the values takes no lock, so callers iterating while other threads add or
		/// remove sessions should lock SyncRoot.
		/// </summary>
		public IEnumerator GetEnumerator()
		{
			return this.sessions.Values.GetEnumerator();
		}	
		
		public ISession GetSessionById(Guid sessionId)
		{
			ISession requestedSession=null;

			// Returns null when the id is not present.
			if(ContainsSession(sessionId))
			{
				requestedSession=(ISession)this.sessions[sessionId];
			}
												
			return requestedSession;
		}		
		
		public Guid GetSessionId(string sessionName)
		{
			Guid requestedSessionId = Guid.Empty;
			
			lock(this.sessions.SyncRoot)
			{
				// Linear scan in which the first matching name wins; Guid.Empty comes back when no
				// name matches.
				foreach(ISession session in this.sessions.Values)
				{
					if(session.SessionName == sessionName)
					{
						requestedSessionId = session.SessionId;
						break;
					}
				}
			}
											
			return requestedSessionId;
		}
	}
}
