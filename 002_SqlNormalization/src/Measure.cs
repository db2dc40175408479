namespace SqlNormalization
{
	/// <summary>
	/// A measure or a dimension level.
	/// </summary>
	internal sealed class Measure
	{
        // ********************************
        // ******* Public Variables *******
        // ********************************
        /// <summary>
        /// The name of the dimension or measure.
        /// </summary>
        public string Name = null;
        /// <summary>
        /// The unique name.
        /// </summary>
        public string UniqueName = null;
        /// <summary>
        /// The hierarchy the dimension comes from.
        /// </summary>
        public Hierarchy Hierarchy = null;
        /// <summary>
        /// The position.
        /// </summary>
        public int Position = 0;
        // ********************************
        // ***** End Public Variables *****
        // ********************************

        // *********************************
        // **** Constructor and Destructor
        // *********************************
		/// <summary>
        /// Empty Constructor.
        /// </summary>
        public Measure()
        {
        }
        // *********************************
        // *** End Constructor and Destructor 
        // *********************************
	}
}
