namespace Obmevel.PDF
{
    /// <summary>
    /// Permissions to encrypt PDF document.
    /// </summary>
    public class Permissions
    {
		/// <summary>
		/// These are plain flags. Nothing in this class turns them into the bit field that the
		/// encryption step writes.
		/// </summary>
		private bool _add;                         // Adding contents
		private bool _copy;                        // Copying contents
		private bool _modify;                      // Modifying contents
		private bool _print;                       // Printing the document

		/// <summary>
		/// Creates a Permissions object.
		/// </summary>
		public Permissions()
		{
			// Every permission starts as false, so nothing is granted until it is set explicitly.
			_add = false;
			_copy = false;
			_modify = false;
			_print = false;
		}

		/// <summary>
		/// Gets or sets the adding flag.
		/// </summary>
		public bool Add
		{
			get
			{
				return _add;
			}
			set
			{
				_add = value;
			}
		}

		/// <summary>
		/// Gets or sets the copying flag.
		/// </summary>
		public bool Copy
		{
			get
			{
				return _copy;
			}
			set
			{
				_copy = value;
			}
		}

		/// <summary>
		/// Gets or sets the modifying flag.
		/// </summary>
		public bool Modify
		{
			get
			{
				return _modify;
			}
			set
			{
				_modify = value;
			}
		}

		/// <summary>
		/// Gets or sets the printing flag.
		/// </summary>
		public bool Print
		{
			get
			{
				return _print;
			}
			set
			{
				_print = value;
			}
		}
	}
}
