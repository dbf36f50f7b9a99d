using System;
using System.Collections.Generic;
using NetTopologySuite.IO.Esri.Dbf;
using NetTopologySuite.IO.Esri.Dbf.Fields;

namespace LordaTia
{
    /// <summary>
    /// Reads a dBASE attribute table record by record, through NetTopologySuite's DbfReader.
    /// Deleted records are read too, so record i stays the attributes of shape i.
    /// </summary>
    public class DBFReader
    {
        private DbfReader reader;

        public DBFReader(string fileName)
        {
            reader = new DbfReader(fileName);
        }

        public IEnumerable<string> Fields
        {
            get
            {
                for (int i = 0; i < reader.Fields.Count; i++)
                    yield return reader.Fields[i].Name;
            }
        }

        /// <summary>
        /// The dBASE type letter: 'C', 'D', 'F', 'L' or 'N'.
        /// </summary>
        public char GetFieldType(string name)
        {
            return (char)reader.Fields[name].FieldType;
        }

        /// <summary>
        /// The .NET type of the field's values (int, long, double or decimal for numbers).
        /// </summary>
        public Type GetFieldDataType(string name)
        {
            DbfField field = reader.Fields[name];
            for (Type t = field.GetType(); t != null; t = t.BaseType)
            {
                if (t.IsGenericType && t.GetGenericTypeDefinition() == typeof(DbfNumericField<>))
                    return t.GetGenericArguments()[0];
            }
            switch (field.FieldType)
            {
                case DbfType.Date:
                    return typeof(DateTime);
                case DbfType.Logical:
                    return typeof(bool);
                default:
                    return typeof(string);
            }
        }

        /// <summary>
        /// Returns -1 for an unknown field.
        /// </summary>
        public int GetFieldIndex(string name)
        {
            for (int i = 0; i < reader.Fields.Count; i++)
            {
                if (reader.Fields[i].Name == name)
                    return i;
            }
            return -1;
        }

        /// <summary>
        /// Moves to the next record; false after the last one.
        /// </summary>
        public bool MoveNext()
        {
            bool deleted;
            return reader.Read(out deleted);
        }

        /// <summary>
        /// The value of field index in the current record, null when empty.
        /// </summary>
        public object GetValue(int index)
        {
            return reader.Fields[index].Value;
        }

        public void Close()
        {
            reader.Dispose();
        }
    }
}
