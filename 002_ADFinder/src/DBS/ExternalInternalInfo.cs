/*
 * Builds an array of column-mapping items, each pairing a displayed table column name with an
 * internal database column name, a width and a flag. A null input string takes the default mapping
 * from DbConfig's dictionary. Any other string is parsed by Reg_Base.ParseString into rows of four
 * fields each, which are converted into items.
 */
using System;
using System.Collections.Generic;

namespace ADFinder.DBS
{
    class ExternalInternalInfo
    {
        public ExternalInternalInfo(string szDbsExt2IntColumnsInfo)
        {
        }


        public class TblColInfoItem
        {
            public string rdbExternal_tblColName;
            public string rdbInternal_dbsColName;
            public int colMaxwidth;
            public bool tbd1;
            public bool isLocalDbsColNameRelevant;
            /// <summary>
            /// Four fields per row, read in this order by the parser: external name, internal name,
            /// width and the "1" flag.
            /// </summary>
            public static int argNumPerElement = 4;
        }

        public static TblColInfoItem[] GetExternalToInternalColInfoList(string szDbsExt2IntColumnsInfo)
        {
            TblColInfoItem[] localTblColInfoList = null;

            int numItemsFound = 0;
            // Only null selects the defaults, so an empty string still goes to the parser.
            if (szDbsExt2IntColumnsInfo == null)
            {
                localTblColInfoList = GetDefaultTblColsInfoList();
            }
            else
            {
                localTblColInfoList = ConvertTblColsInfoStringToList(szDbsExt2IntColumnsInfo, ref numItemsFound);
            }

            return localTblColInfoList;
        }

        private static TblColInfoItem[] GetDefaultTblColsInfoList()
        {
            TblColInfoItem[] localTblColInfoList = null;

            Dictionary<string, string> adColKeysToLocalColUiName = DbConfig.Inst.AdDbsColNameToLocalColUiNameList;

            int nCol = adColKeysToLocalColUiName.Count;

            // The array has one slot per dictionary key. An entry that throws leaves idxOut
            // unchanged, so its slot is reused and the last slots stay null.
            localTblColInfoList = new TblColInfoItem[nCol];

            int idxOut = 0;
            foreach (string dbsColName in adColKeysToLocalColUiName.Keys)
            {
                try
                {
                    localTblColInfoList[idxOut] = new TblColInfoItem();
                    localTblColInfoList[idxOut].rdbInternal_dbsColName = dbsColName;
                    localTblColInfoList[idxOut].rdbExternal_tblColName = adColKeysToLocalColUiName[dbsColName];
                    // The default path uses a fixed width of 200 and leaves
                    // isLocalDbsColNameRelevant false.
                    localTblColInfoList[idxOut].colMaxwidth = 200;
                    localTblColInfoList[idxOut].tbd1 = false;
                    idxOut++;
                }
                catch 
                { }
            }

            return localTblColInfoList;
        }

        private static TblColInfoItem[] ConvertTblColsInfoStringToList(string tblColsInfoString, ref int numOfKeys)
        {
            TblColInfoItem[] localTblColInfoList = null;

            string[][] keyValuePairs = Reg_Base.ParseString(tblColsInfoString, TblColInfoItem.argNumPerElement);

            if (keyValuePairs == null)
            {
                return null;
            }

            try
            {
                // GetLength(0) on the jagged array gives the number of parsed rows.
                numOfKeys = keyValuePairs.GetLength(0);
                localTblColInfoList = new TblColInfoItem[numOfKeys];

                for (int row = 0; row < numOfKeys; row++)
                {
                    localTblColInfoList[row] = new TblColInfoItem();
                    int collIdx = 0;

                    localTblColInfoList[row].rdbExternal_tblColName = keyValuePairs[row][collIdx++];
                    localTblColInfoList[row].rdbInternal_dbsColName = keyValuePairs[row][collIdx++];

                    // An internal name written as two single quotes marks a column with no
                    // internal column.
                    localTblColInfoList[row].isLocalDbsColNameRelevant = !localTblColInfoList[row].rdbInternal_dbsColName.Equals("''");

                    // A non-numeric width or a short row throws, and the catch then discards the
                    // whole list, not just that row. For example, the row Name, cn, 150, 1 gives
                    // width 150, tbd1 true and relevant true.
                    localTblColInfoList[row].colMaxwidth = Convert.ToInt32(keyValuePairs[row][collIdx++]);
                    // Only the exact string "1" gives true.
                    localTblColInfoList[row].tbd1 = (keyValuePairs[row][collIdx++].CompareTo("1") == 0) ? true : false;
                    
                }
            }
            catch 
            {
                localTblColInfoList = null;
            }

            return localTblColInfoList;
        }


      
    }
}
