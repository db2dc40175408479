/*
 * Presents a list of result sets as one result set, with a cursor that moves from one set to the
 * next. Row, value and metadata calls go to the current set. An exception from that set is
 * rethrown through DriverErrors tagged with the CORE source. NextResult closes and releases the
 * set being left, then makes the next one current.
 */
using System;
using System.Data;
using System.Data.Common;
namespace SqlNormalization {
    internal class ResultSetWrapper2 : EvdeFen.Sql.IResultSet, EvdeFen.Sql.IMultipleResultSet {
        //==================================================
        //== INTERNAL members
        //==================================================
        private int          resultSetIdx;
        private EvdeFen.Sql.IResultSet      curResultSet;
        private ItemCollection<EvdeFen.Sql.IResultSet> resultSetList;

        /// <summary>
        /// Example with two sets at index 0: set 0 is closed and its slot cleared, the index moves
        /// to 1, set 1 becomes current, and true is returned. The next call skips closing, since no
        /// set follows, but still clears the slot and returns false. Set 1 stays current for Close
        /// to close.
        /// </summary>
        public bool NextResult() {
            //1)validate that results exist
            if(resultSetList == null || resultSetIdx < 0) {
                return false;
            }

            //2)close out the current result set
            if(resultSetIdx + 1 < resultSetList.GetCount() && resultSetList.ItemAt(resultSetIdx) != null) {
                resultSetList.ItemAt(resultSetIdx).Close();
            }
            // The slot is cleared even when the set was not closed here, so the list no longer
            // holds it.
            resultSetList.SetAt(resultSetIdx, null);

            //3)move to the next result set
            resultSetIdx++;
            if(resultSetIdx >= resultSetList.GetCount()) {
                return false;
            }

            curResultSet = resultSetList.ItemAt(resultSetIdx);

            //4)if success, return true
            return true;
        }

        public bool IsSPResult() {
            // An 'is' test is already false on null, so the null check only makes the intent
            // plain.
            if(curResultSet != null && curResultSet is EvdeFen.Sql.ISPResultSet) {
                return true;
            } else {
                return false;
            }
        }

        public bool Previous() {
            try {
                if(curResultSet != null) {
                    return curResultSet.Previous();
                }
            } catch( Exception e ) {
                throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE);
            }

            return false;
        }

        public bool Next() {
            try {
                if(curResultSet != null) {
                    return curResultSet.Next();
                }
            } catch( Exception e ) {
                throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE);
            }

            return false;
        }

        public bool Absolute( int val ) {
            try {
                if(curResultSet != null) {
                    return curResultSet.Absolute(val);
                }
            } catch( Exception e ) {
                throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE);
            }

            return false;
        }

        /// <summary>
        /// Closes only the current set; sets cleared earlier by NextResult are not touched again.
        /// </summary>
        public void Close() {
            try {
                if(curResultSet != null) {
                    curResultSet.Close();
                }
            } catch( Exception e ) {
                throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE);
            }
        }

        public EvdeFen.Sql.ColumnInfo[] GetMetadata() {
            try {
                if(curResultSet != null) {
                    return curResultSet.GetMetadata();
                }
            } catch( Exception e ) {
                throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE);
            }

            return null;
        }

        /// <summary>
        /// Unlike the methods above, there is no null check here, so any failure on a missing set
        /// is wrapped like other errors.
        /// </summary>
        public object GetValue( int columnIndex ) {
            try {
                return curResultSet.GetValue(columnIndex);
            } catch( Exception e ) {
                throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE);
            }
        }

        public object GetValue( int columnIndex, int usageType ) {
            try {
                return curResultSet.GetValue(columnIndex, usageType);
            } catch( Exception e ) {
                throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE);
            }
        }

        /// <summary>
        /// Not wrapped in the error translation; returns 0 when no set is current.
        /// </summary>
        public int GetColumnCount() {
            if(curResultSet != null) {
                return curResultSet.GetColumnCount();
            }

            return 0;
        }

        public int GetRowsAffected() {
            if(curResultSet != null) {
                return curResultSet.GetRowsAffected();
            }

            // Returns -1 when no set is current.
            return -1;
        }

        public void AddNextPageWatcher(EvdeFen.Sql.INextPageWatcher _watcher) {
            curResultSet.AddNextPageWatcher(_watcher);
        }
    }
} // END NAMESPACE
