namespace CalraVia.GalviVex.Model
{
	/// <summary>
	/// Rappresent a range of min max value
	/// </summary>
	internal class Range
	{
		/// <summary>
		/// The minimum value
		/// </summary>
		public int Min { get; set; }

		/// <summary>
		/// The maximum value
		/// </summary>
		public int Max { get; set; }

		/// <summary>
		/// Default Constructor ~ set Min and Max to 0
		/// </summary>
		public Range()
		{
			Min = 0;
			Max = 0;
		}

		/// <summary>
		/// Almost Complete Constructor
		/// </summary>
		/// <param name="min">The min value of the range</param> 
		/// <param name="max">The max value of the range</param> 
		public Range(int min, int max)
		{
			Min = min;
			Max = max;
		}
	}
}
