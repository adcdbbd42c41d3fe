using Newtonsoft.Json.Linq;

namespace FBEntities.FBObjects {
	/// <summary>
	/// Interfeisas, kuris naudojamas identifikuojant, kad objektas yra FBObject objektas.
	/// </summary>
	public interface IFBObject {
		/// <summary>
		/// Parsina obektą į sistemą iš JSON eilutės.
		/// </summary>
		/// <param name="text">Simbolių eilutė su JSON komponentais.</param>
		void Parse(JObject text);
	}

	/// <summary>
	/// Interfeisas skirtas žymėti objektus, kurie gali būti atnaujinti.
	/// </summary>
	public interface IFBUpdatable : IFBObject {
		/// <summary>
		/// Įvykis apeinantis poperkėlimą ir pranešantis, kad objektas buvo atnaujintas.
		/// </summary>
		event UpdateEventHandler Updated;
	}
}
