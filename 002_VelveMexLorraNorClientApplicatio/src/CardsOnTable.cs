/*
 * Keeps the table as an ordered list of CardSet columns, each created empty by AddColumn; cards
 * are placed by column index, so a column must exist before cards go into it.
 */
using System;
using System.Collections;
using VelveMex.GameManagement.Types;

namespace VelveMex.LorraNor.ClientApplication
{
	class CardsOnTable
	{
		private ArrayList columns;
		public int Columns { get { return columns.Count; } }

		public CardsOnTable()
		{
			columns = new ArrayList();
		}

		public void AddColumn()
		{
			CardSet set = new CardSet();
			columns.Add(set);
		}

		public void RemoveColumn(int position)
		{
			// Later columns shift down one index, so any column numbers held elsewhere above the
			// removed one change.
			columns.RemoveAt(position);
		}
        
		public void Clear() 
		{
			columns.Clear();
		}
		
		public void AddCard(Card c, int column)
		{
			CardSet set = (CardSet)columns[column];
			set.AddCard(c);
		}

		public void AddCard(Card c, int column, int position)
		{
			CardSet set = (CardSet)columns[column];
			set.AddCard(c, position);
		}
        public CardSet this [int index] 
		{
			get 
			{
				if(index >=0 && index < Columns)
				{
					return (CardSet) columns[index];			
				}
				throw new ArgumentOutOfRangeException();
			}
			
		}
	}
}
