using System;

namespace FBEntities
{
	/// <summary>
	/// Progress of an upload, in percent.
	/// </summary>
	public class PercentCompleteArgs : EventArgs
	{
		public readonly int Percent;

		public PercentCompleteArgs(int percent)
		{
			Percent = percent;
		}
	}
}
