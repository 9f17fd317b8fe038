using System;
using Microsoft.VisualBasic.CompilerServices;

namespace Photo
{
    /// <summary>
    /// Holds the file facts read once at construction; Name, Path and Person can change afterwards,
    /// but DateTime and Size stay fixed.
    /// </summary>
    public class PhotoItem
    {
        private string _nameRenamed;
        private readonly DateTime _dateTimeRenamed;
        private readonly string _sizeRenamed;
        private string _pathRenamed;
        private string _fullPath;
        private string _person;

        public PhotoItem(string filename)
        {
            System.IO.FileInfo fileInfo;
            try
            {
                fileInfo = new System.IO.FileInfo(filename);
                // Integer division truncates, so a 1,500-byte file shows as "1 KB" and anything
                // under 1,024 bytes as "0 KB".
                _sizeRenamed = (fileInfo.Length / 1024).ToString("N0") + " KB";
                _dateTimeRenamed = fileInfo.LastWriteTime;
                _nameRenamed = fileInfo.Name;
                _pathRenamed = fileInfo.DirectoryName;
                return;
            }
            catch (Exception error)
            {
                ProjectData.SetProjectError(error);
                Exception ex = error;
                ProjectData.ClearProjectError();
                return;
            }
        }

        public string Person
        {
            get
            {
                return _person;
            }
            set
            {
                _person = value;
            }
        }

        public string Name
        {
            get
            {
                return _nameRenamed;
            }
            set
            {
                _nameRenamed = value;
            }
        }

        public DateTime DateTime
        {
            get
            {
                return _dateTimeRenamed;
            }
        }

        public string Size
        {
            get
            {
                return _sizeRenamed;
            }
        }

        public string ToolTipPath
        {
            get
            {
                // A thumbnail named "a.thumb.jpg" maps to "a.jpg"; an empty FullPath stays empty.
                return FullPath.Replace(".thumb.", ".");
            }
        }

        public string Path
        {
            get
            {
                return _pathRenamed;
            }
            set
            {
                _pathRenamed = value;
            }
        }

        public string FullPath
        {
            get
            {
                // This checks the disk on every read, so the result changes if the folder is
                // created or removed.
                if (Path == null || Name == null || !System.IO.Directory.Exists(Path))
                    return "";
                return System.IO.Path.Combine(Path, Name);
            }
            set
            {
                // The stored value is never read back, because the getter always rebuilds the path
                // from Path and Name.
                _fullPath = value;
            }
        }

        public override string ToString()
        {
            return FullPath;
        }
    }
}
