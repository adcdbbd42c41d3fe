namespace FBEntities.FBConnections {
	/// <summary>
	/// Interfeisas, kuris naudojamas sujungti FBUser ar FBPage objektų informaciją ir statistiką.
	/// </summary>
	public interface IFBConnection {
		/// <summary>
		/// Parsina informaciją į sistemą iš JSON simbolių eilutės
		/// </summary>
		/// <param name="senderId">ID vartotojo, kurio informacija parsinama</param>
		void Parse(string senderId);
	}
}
