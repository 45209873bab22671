using System;
using System.Data;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// ADOFields is an implementation of IDataFieldCollection that is used internally
    /// within ADORecordset to provide field access to data read from a database query.
    /// </summary>
    public class ADOFields : IDataFieldCollection
    {
        /// <summary>
        /// Exactly one source is used: the reader when DR is set, otherwise the DataTable and its
        /// current row.
        /// </summary>
        private IDataReader DR;
        private DataTable DT;
        private ADOField CurrentADOField;
        private DataRow DTRow;

        /// <summary>
        /// Property providing access to a field by its field name.
        /// </summary>
        /// <param name="FieldName"></param>
        /// <returns></returns>
        public DataField this[string FieldName]
        {
            get
            {
                return GetField(FieldName);
            }
        }

        /// <summary>
        /// This method can be used to retrieve field data by name.
        /// Don't store the return value of this method as its validity
        /// may be affected by movement of the recordset referencing
        /// this fields collection.
        /// </summary>
        /// <param name="Name"></param>
        /// <returns></returns>
        public ADOField GetField(string Name)
        {
            object Value;
            // Only a NullReferenceException, as when no row is set, yields a null value. An
            // unknown name still throws.
            if (DR != null)
            {
                try
                {
                    Value = DR[Name];
                }
                catch (NullReferenceException)
                {
                    Value = null;
                }
            }
            else
            {
                try
                {
                    Value = DTRow[Name];
                }
                catch (NullReferenceException)
                {
                    Value = null;
                }
            }
            // CurrentADOField is replaced on every lookup, so earlier field objects are not
            // tracked.
            CurrentADOField = new ADOField(Name, Value);
            return CurrentADOField;
        }

        /// <summary>
        /// Returns a boolean value indicating whether the Fields object
        /// referenced has a field with the name given in the Name argument.
        /// </summary>
        /// <param name="Name"></param>
        /// <returns></returns>
        public bool HasField(string Name)
        {
            bool Result;
            // An unknown name raises IndexOutOfRangeException from a data reader but
            // ArgumentException from a DataRow, so each branch catches its own exception.
            if (DR != null)
            {
                try
                {
                    System.Object VarValue = DR[Name];
                    Result = true;
                }
                catch (IndexOutOfRangeException)
                {
                    Result = false;
                }
            }
            else
            {
                try
                {
                    System.Object VarValue = DTRow[Name];
                    Result = true;
                }
                catch (ArgumentException)
                {
                    Result = false;
                }
            }
            return Result;
        }

        /// <summary>
        /// Property providing access to a field by its index in the
        /// database.
        /// </summary>
        /// <param name="FieldIndex"></param>
        /// <returns></returns>
        public DataField this[int FieldIndex]
        {
            get
            {
                return GetField(FieldIndex);
            }
        }

        /// <summary>
        /// This method can be used to retrieve field data by index.
        /// Don't store the return value of this method as its validity
        /// may be affected by movement of the recordset referencing
        /// this fields collection.
        /// </summary>
        /// <param name="Index"></param>
        /// <returns></returns>
        public ADOField GetField(int Index)
        {
            // If the table or row is missing, the field gets an empty name and a null value.
            string Name = string.Empty;
            object Value;
            if (DR != null)
            {
                try
                {
                    Name = DR.GetName(Index);
                    Value = DR[Index];
                }
                catch (NullReferenceException)
                {
                    Value = null;
                }
            }
            else
            {
                try
                {
                    Name = DT.Columns[Index].ColumnName;
                    Value = DTRow[Index];
                }
                catch (NullReferenceException)
                {
                    Value = null;
                }
            }
            CurrentADOField = new ADOField(Name, Value);
            return CurrentADOField;
        }



        /// <summary>
        /// Enumerate the fields.
        /// </summary>
        /// <returns>The enumerator for the fields.</returns>
        public System.Collections.Generic.IEnumerator<DataField> GetEnumerator() {
            // Count is read on each pass and is -1 with no source, in which case nothing is
            // yielded.
            for (int i = 0; i < Count; i++) {
                yield return DR != null ? new ADOField(DR.GetName(i), DR.GetValue(i)) : new ADOField(DT.Columns[i].ColumnName, DTRow[i]);
            }
        }

        /// <summary>
        /// Enumerate the fields.
        /// </summary>
        /// <returns>The enumerator for the fields.</returns>
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
            return GetEnumerator();
        }

        /// <summary>
        /// Constructor for DataReader ADORecordset instance
        /// </summary>
        /// <param name="ActiveDR"></param>
        public ADOFields(ref System.Data.IDataReader ActiveDR)
        {
            // Only the current reference is stored. The ref does not make later changes to the
            // caller's variable visible here.
            DR = ActiveDR;
        }

        /// <summary>
        /// Constructor for DataSet ADORecordset instance
        /// </summary>
        /// <param name="ActiveDT"></param>
        /// <param name="ActiveDTRow"></param>
        public ADOFields(ref System.Data.DataTable ActiveDT, ref System.Data.DataRow ActiveDTRow)
        {
            // The same holds for the row, so after every move the recordset must pass the new row
            // through ChangeDTRow.
            DTRow = ActiveDTRow;
            DT = ActiveDT;
        }

        /// <summary>
        /// Change the DataRow used by this instance
        /// </summary>
        /// <param name="ActiveDTRow"></param>
        public void ChangeDTRow(ref DataRow ActiveDTRow)
        {
            DTRow = ActiveDTRow;
        }

        /// <summary>
        /// Count
        /// </summary>
        public int Count
        {
            // -1 if something is wrong with the underlying data store
            // indeterminate until populated with at least one read
            // before that, 0.
            get
            {
                if (DR == null && DT == null) return -1;
                // The reader takes precedence when both sources are set.
                if (DR != null) return DR.FieldCount;
                return DT.Columns.Count;
            }
        }
    }
}
