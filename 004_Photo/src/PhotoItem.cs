/*
 * Describes one image file on disk: the constructor reads its size, last write time, name and
 * folder once, and the properties expose them, with name, folder and person settable afterwards.
 * FullPath rebuilds the path from folder and name on every read, and ToolTipPath and ToString
 * build on it.
 */
using System;

namespace Photo
{
    public class PhotoItem
    {
        private string _name;
        private readonly DateTime _dateTime;
        private readonly string _size;
        private string _path;
        private string _fullPath;
        private string _person;

        public PhotoItem(string filename)
        {
            try
            {
                System.IO.FileInfo fileInfo = new System.IO.FileInfo(filename);
                // Integer division rounds down to whole kilobytes, so 1,536,000 bytes shows as
                // "1,500 KB" and a file under 1024 bytes as "0 KB".
                _size = (fileInfo.Length / 1024).ToString("N0") + " KB";
                _dateTime = fileInfo.LastWriteTime;
                _name = fileInfo.Name;
                _path = fileInfo.DirectoryName;
            }
            catch (Exception)
            {
                // A file that can't be read leaves its facts empty.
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
                return _name;
            }
            set
            {
                _name = value;
            }
        }

        public DateTime DateTime
        {
            get
            {
                return _dateTime;
            }
        }

        public string Size
        {
            get
            {
                return _size;
            }
        }

        public string ToolTipPath
        {
            get
            {
                // Every ".thumb." becomes ".", so "a.thumb.jpg" shows as "a.jpg".
                return FullPath.Replace(".thumb.", ".");
            }
        }

        public string Path
        {
            get
            {
                return _path;
            }
            set
            {
                _path = value;
            }
        }

        public string FullPath
        {
            get
            {
                // Checks the disk on each read and returns an empty string, never null, when the
                // folder is unset or missing.
                if (Path == null || Name == null || !System.IO.Directory.Exists(Path))
                    return "";
                return System.IO.Path.Combine(Path, Name);
            }
            set
            {
                _fullPath = value;
            }
        }

        public override string ToString()
        {
            return FullPath;
        }
    }
}
