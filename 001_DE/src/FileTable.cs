using System;
using System.Data;
using System.IO;

namespace DE
{
    /// <summary>
    /// The project's file list. Window1 binds its ListView to one FileTable for the whole session,
    /// and DualEyesProcessor walks its rows. FileType is "A" for audio and "V" for video; the
    /// processor appends "W" when a file failed.
    /// </summary>
    public class FileTable : DataTable
    {
        public FileTable() : base("FileTable")
        {
            Columns.Add("Process", typeof(bool));
            Columns.Add("FileType", typeof(string));
            Columns.Add("FileName", typeof(string));
            Columns.Add("OutputName", typeof(string));
            Columns.Add("Warning", typeof(string));
        }

        public void Add_File(string path)
        {
            string fileType = "V";
            if (DualEyesHelpers.IsSoundFile(path) || DualEyesHelpers.isCompressedAudio(Path.GetExtension(path)))
            {
                fileType = "A";
            }
            Rows.Add(true, fileType, path, "", "");
        }

        public void Remove_File(int index)
        {
            Rows.RemoveAt(index);
        }

        public void saveFile(string path)
        {
            WriteXml(path, XmlWriteMode.WriteSchema);
        }

        /// <summary>
        /// The file is read into a separate table first, so a file that can't be read throws and
        /// leaves this table, which stays bound to the window, as it was.
        /// </summary>
        public void loadFile(string path)
        {
            FileTable loaded = new FileTable();
            loaded.ReadXml(path);
            Clear();
            foreach (DataRow row in loaded.Rows)
            {
                ImportRow(row);
            }
        }
    }
}
