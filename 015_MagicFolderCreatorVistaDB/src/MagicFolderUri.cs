using System;
using System.IO;

// 008 (assembly MagicFolderCreator) compiles this file too, with SQLCLIENT defined.
#if SQLCLIENT
namespace MagicFolderCreator
#else
namespace MagicFolderCreator_VistaDB
#endif
{
	/// <summary>
	/// Represent a magic folder URI
	/// </summary>
	public class MagicFolderUri
	{
		/// <summary>
		/// File type Magic folder
		/// </summary>
		public const string FileType = "6";
		/// <summary>
		/// Web site type Magic folder
		/// </summary>
		public const string WebType = "7";
		/// <summary>
		/// Folder type Magic folder
		/// </summary>
		public const string FolderType = "20";

		/// <summary>
		/// The real path of the content
		/// </summary>
		private string path_;
		/// <summary>
		/// The title of the Magic folder instance
		/// </summary>
		private string title_;
		/// <summary>
		/// The type of magic folder instance
		/// </summary>
		private string type_;
		/// <summary>
		/// The path of the old Magic folder instance in case we are updating it's path
		/// </summary>
		private string oldPath_;
		/// <summary>
		/// Get the path of the instance
		/// </summary>
		public string Path
		{
			get
			{
				return this.path_;
			}
		}
		/// <summary>
		/// Get the path of the old instance
		/// </summary>
		public string OldPath
		{
			get
			{
				return this.oldPath_;
			}
		}
		/// <summary>
		/// Get the title of the Magic folder instance
		/// </summary>
		public string Title
		{
			get
			{
				return this.title_;
			}
		}
		/// <summary>
		/// Get the type of the Magic folder instance
		/// </summary>
		public string Type
		{
			get
			{
				return this.type_;
			}
		}

		/// <summary>
		/// Initializes a new instance with a path
		/// </summary>
		/// <param name="path">The path to use, it is automatically figured if it is a web page with a relative path</param>
		public MagicFolderUri(string path)
		{
			this.path_ = path;
			// Throws UriFormatException for a relative path or one Uri cannot parse.
			Uri fileUri = new Uri(path);
			// FileInfo is built only for file URIs, since a web address is no valid file path.
			FileInfo info = fileUri.IsFile ? new FileInfo(path) : null;
			// Only file URIs get a title, taken from the last path segment; anything else is
			// titled "[Untitled]".
			this.title_ = fileUri.IsFile ? info.Name : @"[Untitled]" ;
			this.type_  = fileUri.IsFile ? FileType : WebType ;
			if (this.type_ == FileType)
			{
				if (System.IO.Path.IsPathRooted(this.Path))
				{
					// A rooted file path with no extension is treated as a folder, so an
					// extensionless file is also classed as a folder and a folder name containing
					// a dot as a file.
					if (System.IO.Path.GetExtension(this.Path) == "")
						this.type_ = FolderType;

				}
				else 
				{
					// A file URI whose text is not rooted is reclassed as a web page.
					this.type_ = WebType;
				}
			}
		}

		/// <summary>
		/// Initializes a new instance with a path, a title, a path for an old instance
		/// </summary>
		/// <param name="path">The path to use, it is automatically figured if it is a web page with a relative path</param>
		/// <param name="title">The title to use for the instance</param>
		/// <param name="oldPath">The path of an old matching instance</param>
		public MagicFolderUri(string path, string title, string oldPath)
		{
			this.oldPath_ = oldPath;
			this.path_	  = path;
			this.title_   = title;
			Uri fileUri = new Uri(path);
			// Unlike the one-argument constructor, the title given by the caller is kept whatever
			// the type.
			this.type_  = fileUri.IsFile ? FileType : WebType ;
			if (this.type_ == FileType)
			{
				if (System.IO.Path.IsPathRooted(this.Path))
				{
					if (System.IO.Path.GetExtension(this.Path) == "")
						this.type_ = FolderType;

				}
				else 
				{
					this.type_ = WebType;
				}
			}
		}

		/// <summary>
		/// Initializes a new instance with a path and a title
		/// </summary>
		/// <param name="path">The path to use, it is automatically figured if it is a web page with a relative path</param>
		/// <param name="title">The title to use for the instance</param>
		public MagicFolderUri(string path, string title)
		{
			this.path_	  = path;
			this.title_   = title;
			Uri fileUri = new Uri(path);
			this.type_  = fileUri.IsFile ? FileType : WebType ;
			if (this.type_ == FileType)
			{
				if (System.IO.Path.IsPathRooted(this.Path))
				{
					if (System.IO.Path.GetExtension(this.Path) == "")
						this.type_ = FolderType;

				}
				else 
				{
					this.type_ = WebType;
				}
			}
		}
	}
}
