namespace SqlNormalization
{
	/// <summary>
	/// Holds the column data for a SqlColumn in a foreign table.
	/// </summary>
	internal sealed class CubeReference
	{
        // ********************************
        // ******* Public Variables *******
        // ********************************
        /// <summary>
        /// Possibly null name of a sql column in a foreign table.
        /// </summary>
        public string Name = null;
        /// <summary>
        /// The catalog being referenced.
        /// </summary>
        public string Catalog = null;
        /// <summary>
        /// The schema being referenced.
        /// </summary>
        public string Schema = null;
        /// <summary>
        /// The hierarchy this column refers to.
        /// </summary>
        public Hierarchy Hierarchy = null;
        /// <summary>
        /// The SQL table of the reference.
        /// </summary>
        public EvdeFen.Sql.SqlTable Table = null; 
        // ********************************
        // ***** End Public Variables *****
        // ********************************

        // *********************************
        // **** Constructor and Destructor
        // *********************************
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <param name="schema">The schema.</param>
        /// <param name="catalog">The catalog.</param>
        public CubeReference(string name, string schema, string catalog)
        {
            Name = name;

            Schema = schema;

            Catalog = catalog;
        }       
        // *********************************
        // *** End Constructor and Destructor 
        // *********************************

	}
}
