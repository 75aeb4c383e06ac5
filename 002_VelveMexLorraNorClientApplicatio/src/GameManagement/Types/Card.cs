namespace VelveMex.GameManagement.Types
{
	public enum CardSuit
	{
		Cuori,
		Quadri,
		Fiori,
		Picche
	}

	/// <summary>
	/// A playing card: its suit and its value (1 = ace ... 13 = king).
	/// </summary>
	public class Card
	{
		private CardSuit suit;
		private int value;

		public Card(CardSuit suit, int value)
		{
			this.suit = suit;
			this.value = value;
		}

		public CardSuit Suit { get { return this.suit; } }
		public int Value { get { return this.value; } }
	}
}
