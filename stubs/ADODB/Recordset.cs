// Stand-in for ADODB (the COM ADO library, not served): a disconnected recordset held in memory.
// Fields are appended before Open; AddNew adds a row and makes it current; a field's Value reads
// and writes the current row.
using System;
using System.Collections.Generic;

namespace ADODB
{
    public enum DataTypeEnum
    {
        adInteger = 3,
        adDate = 7,
        adBSTR = 8,
        adDecimal = 14,
        adNumeric = 131
    }

    public enum FieldAttributeEnum
    {
        adFldUnspecified = -1,
        adFldIsNullable = 32
    }

    public enum CursorTypeEnum
    {
        adOpenStatic = 3
    }

    public enum LockTypeEnum
    {
        adLockOptimistic = 3
    }

    public class Recordset
    {
        internal readonly List<object[]> Rows = new List<object[]>();
        internal int Position = -1;

        public Recordset()
        {
            Fields = new Fields(this);
        }

        public Fields Fields { get; }

        public CursorTypeEnum CursorType { get; set; }

        public LockTypeEnum LockType { get; set; }

        public object ActiveConnection { get; set; }

        // Opens the recordset disconnected, with the fields appended so far.
        public void Open()
        {
            if (ActiveConnection != null)
            {
                throw new NotSupportedException("Only a disconnected recordset can be opened here.");
            }
            if (Fields.Count == 0)
            {
                throw new InvalidOperationException("The recordset has no fields to open.");
            }
            IsOpen = true;
        }

        public void AddNew()
        {
            if (!IsOpen)
            {
                throw new InvalidOperationException("The recordset is not open.");
            }
            object[] row = new object[Fields.Count];
            for (int i = 0; i < row.Length; i++)
            {
                row[i] = DBNull.Value;
            }
            Rows.Add(row);
            Position = Rows.Count - 1;
        }

        public void MoveFirst()
        {
            if (Rows.Count == 0)
            {
                throw new InvalidOperationException("Either BOF or EOF is true: the recordset has no rows.");
            }
            Position = 0;
        }

        internal bool IsOpen { get; private set; }
    }

    public class Fields
    {
        private readonly Recordset owner;
        private readonly List<Field> items = new List<Field>();

        internal Fields(Recordset owner)
        {
            this.owner = owner;
        }

        public int Count => items.Count;

        public Field this[int Index] => items[Index];

        public void Append(string Name, DataTypeEnum Type, int DefinedSize = 0, FieldAttributeEnum Attrib = FieldAttributeEnum.adFldUnspecified)
        {
            if (owner.IsOpen)
            {
                throw new InvalidOperationException("Fields can't be appended to an open recordset.");
            }
            items.Add(new Field(owner, items.Count, Name, Type));
        }
    }

    public class Field
    {
        private readonly Recordset owner;
        private readonly int index;

        internal Field(Recordset owner, int index, string name, DataTypeEnum type)
        {
            this.owner = owner;
            this.index = index;
            Name = name;
            Type = type;
        }

        public string Name { get; }

        public DataTypeEnum Type { get; }

        public byte NumericScale { get; set; }

        public byte Precision { get; set; }

        public object Value
        {
            get
            {
                return owner.Rows[CurrentRow()][index];
            }
            set
            {
                owner.Rows[CurrentRow()][index] = value ?? DBNull.Value;
            }
        }

        private int CurrentRow()
        {
            if (owner.Position < 0 || owner.Position >= owner.Rows.Count)
            {
                throw new InvalidOperationException("Either BOF or EOF is true, or the current record has been deleted.");
            }
            return owner.Position;
        }
    }
}
