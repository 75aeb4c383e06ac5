/*
 * Carries a tournament and round identifier, a start flag, a status code, a username and free-form
 * metadata as event data that a handler can cancel through the inherited Cancel flag.
 */
using System.ComponentModel;

namespace VelveMex.CommunicationLayer
{
	/// <summary>
	/// Event data describing the status of a tournament round.
	/// </summary>
	public class TorneoStatusEventArgs : CancelEventArgs
	{
        private bool start;
        private int torneoID;
        private int turnoID;
        private string username = string.Empty;
        /// <summary>
        /// Starts at -1 until assigned, so an unset status reads as -1 rather than 0.
        /// </summary>
        private int stato = -1;
        private string metadata = "";

		/// <summary>
		/// Passing false makes Cancel start unset, so only a handler setting it true cancels the
		/// event.
		/// </summary>
		public TorneoStatusEventArgs() : base(false)
		{
		}

		public string Username { 
			get{ 
				return username;
			}
			set{
				// Stored without checks, so assigning null replaces the empty-string default.
				username = value;
			}
		}
        public bool Start { 
			get{ 
				return start;
			}
			set{
                start = value;
			}
		}
        public int Stato
        {
            get
            {
                return stato;
            }
            set
            {
                stato = value;
            }
        }

        public int TorneoID
        {
            get
            {
                return torneoID;
            }
            set
            {
                torneoID = value;
            }
        }

        public int TurnoID
        {
            get
            {
                return turnoID;
            }
            set
            {
                turnoID = value;
            }
        }
        
        public string Metadata
        {
            get
            {
                return metadata;
            }
            set
            {
                // Stored as given, so null can replace the empty default.
                metadata = value;
            }
        }

    }
}
