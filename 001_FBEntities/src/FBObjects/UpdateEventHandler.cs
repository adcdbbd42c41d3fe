using System;

namespace FBEntities.FBObjects {
	/// <summary>
	/// Apie aktyvuojamas naujinimas įvykis.
	/// </summary>
	/// <param name="sender">Siuntėjas</param>
	/// <param name="e">Papildomas argumentas</param>
	public delegate void UpdateEventHandler(object sender, EventArgs e);
}
