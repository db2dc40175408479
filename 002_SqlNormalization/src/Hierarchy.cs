using System;

namespace SqlNormalization
{
	/// <summary>
	/// Represents a hierarchy of the cube together with its levels.
	/// </summary>
	internal sealed class Hierarchy
	{
        // ********************************
        // ******* Public Variables *******
        // ********************************
        
        /// <summary>
        /// The levels of the hierarchy.
        /// </summary>
        public ItemCollection<Level> Levels = new ItemCollection<Level>();
        /// <summary>
        /// The extended properties of the hierarchy.
        /// </summary>
        public KeyedMap<string, string> Properties = new KeyedMap<string, string>();
        /// <summary>
        /// The name of the hierarchy.
        /// </summary>
        public string Name = "";
        /// <summary>
        /// The caption of the hierarchy.
        /// </summary>
        public string Caption = "";
        /// <summary>
        /// The parent level.
        /// </summary>
        public Level Parent = null;
        /// <summary>
        /// The child level.
        /// </summary>
        public Level Child = null;
        /// <summary>
        /// Whether the hierarchy has been loaded.
        /// </summary>
        public bool IsLoaded = false;
        // ********************************
        // ***** End Public Variables *****
        // ********************************

        // *********************************
        // **** Constructor and Destructor
        // *********************************
        /// <summary>
        /// Empty constructor.
        /// </summary>
        
        public Hierarchy()
        {
        }

        /// <summary>
        /// Constructor with the name of the hierarchy.
        /// </summary>
        /// <param name="name">The name</param>
        public Hierarchy(string name)
        {
            Name = name;
        }
        // *********************************
        // *** End Constructor and Destructor 
        // *********************************
	}

    internal sealed class Level
	{
        // ********************************
        // ******* Public Variables *******
        // ********************************
        /// <summary>
        /// The name of the level.
        /// </summary>
        public string Name = null;
        /// <summary>
        /// The index of the level.
        /// </summary>
        public int Index = -1;
        /// <summary>
        /// The ordinal of the level.
        /// </summary>
        public int Ordinal = 1; 
        // ********************************
        // ***** End Public Variables *****
        // ********************************

        // *********************************
        // **** Constructor and Destructor
        // *********************************
        /// <summary>
        /// Empty constructor.
        /// </summary>
        public Level()
        {
        }
        // *********************************
        // *** End Constructor and Destructor 
        // *********************************

	}
}
