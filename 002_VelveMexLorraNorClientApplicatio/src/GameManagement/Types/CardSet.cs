using System;
using System.Collections;

namespace VelveMex.GameManagement.Types
{
	/// <summary>
	/// An ordered set of cards (a meld on the table).
	/// </summary>
	public class CardSet : CollectionBase
	{
		public Card this[int index]
		{
			get { return (Card)this.List[index]; }
		}

		public void AddCard(Card c)
		{
			this.List.Add(c);
		}

		public void AddCard(Card c, int position)
		{
			this.List.Insert(position, c);
		}
	}
}
