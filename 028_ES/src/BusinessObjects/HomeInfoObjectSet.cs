/*
 * Describes a record set made of one main table and two one-to-many sub-tables, and provides three
 * maintenance routines that work on it. Each routine follows the same path: it clears the set's
 * values and filters, filters on a sub-table or on the main table, loads matching rows, rewrites
 * fields row by row, and writes the rows back with Update2DB. The loaded rows in MainTable and the
 * filter state are shared by all routines, so each one resets them before it starts. The two
 * Register methods also send every rebuilt expression's relations through a TransactionJoiner that
 * is joined to m_oDba beforehand.
 */
using System;
using System.Collections.Generic;

namespace BusinessObjects
{
	/// <summary>
	/// Reused set object. Its schema is fixed once by Init_, and each public operation starts from
	/// cleared values and filters.
	/// </summary>
	internal class HomeInfoObjectSet : BOSet
	{
		public HomeInfoObjectSet()
		{
			// The schema has to exist before any filter, sub-table lookup or GetList call, so it
			// is built here rather than on first use.
			Init_();
		}


		/// <summary>
		/// Builds the schema only: the main table, then each sub-table followed by its fields and
		/// its foreign key back to the main table. AddFldInSub and AddFk name a sub-table by key,
		/// so each AddSubTable call must come before the calls that use that key.
		/// </summary>
		protected override void Init_()
		{
			// The empty strings leave every optional main-table setting at its blank value.
			SetMainTable(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("ZZZR7W8"), "", "", "", "", "");

			// The first main field is the only main field that passes true as the last argument.
			// The integer and string fields after it use the default optional arguments.
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhW8R"), CLDBCommon.ESDataTypes.es_string, "", "", 0, true);
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYRZXR"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYRb8R"), CLDBCommon.ESDataTypes.es_Integer);
			// Several fields from here on share the same display name, taken from
			// Enum_DispName.ES_HomeInfo_Id. Other fields pass an empty display name.
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7bl"), CLDBCommon.ESDataTypes.es_Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7bZ8"), CLDBCommon.ESDataTypes.es_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7b5X"), CLDBCommon.ESDataTypes.es_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7b0R"), CLDBCommon.ESDataTypes.es_Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7b1R"), CLDBCommon.ESDataTypes.es_string, "", "", 1000);
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7b37"), CLDBCommon.ESDataTypes.es_string, "", "", 4000);
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7b97"), CLDBCommon.ESDataTypes.es_Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7bb"), CLDBCommon.ESDataTypes.es_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7bd8"), CLDBCommon.ESDataTypes.es_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7bd3"), CLDBCommon.ESDataTypes.es_Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7bd9"), CLDBCommon.ESDataTypes.es_string, "", "", 1000);
			AddFldInMain(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7bf"), CLDBCommon.ESDataTypes.es_string, "", "", 4000);


			// First sub-table: Enum_SaveAction.none and a one-to-many relation, with three fields.
			// ResetReferenceText filters on this table.
			AddSubTable(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdfI"), "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdfI"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdLI"), CLDBCommon.ESDataTypes.es_string);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdfI"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVd2a"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdfI"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdYa"), CLDBCommon.ESDataTypes.es_string);
			// Both delete actions are none, so removing a main record changes nothing in this
			// sub-table through the key.
			AddFk(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7W8"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdfI"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVd2R8"), Enum_DelAction.none, Enum_DelAction.none);

			// Second sub-table: also one-to-many with Enum_SaveAction.none. Its first field is the
			// only one here that passes true as the last argument.
			AddSubTable(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdZX"), CLDBCommon.ESDataTypes.es_Integer, "", "", 0, true);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdSF"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdeF"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdGF"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdfF"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdzX"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdaX"), CLDBCommon.ESDataTypes.es_string, "", "", 1000);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdiI"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdLI"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdaI"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVd9I"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdUR8"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdAR8"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdMF"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdgb"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdNb"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdOb"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdyb"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdPb"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdbg8"), CLDBCommon.ESDataTypes.es_string, "", "", 4000);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdbm"), CLDBCommon.ESDataTypes.es_string, "", "", 4000);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdom"), CLDBCommon.ESDataTypes.es_string, "", "", 200);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdq6"), CLDBCommon.ESDataTypes.es_string);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdsm"), CLDBCommon.ESDataTypes.es_string);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdcR8"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdZR8"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdpR8"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdTb"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdAg8"), CLDBCommon.ESDataTypes.es_Integer);
			AddFldInSub(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdHg8"), CLDBCommon.ESDataTypes.es_Integer);
			// Unlike the first foreign key, the first delete action here is cascade.
			AddFk(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaR7W8"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdw"), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdRg8"), Enum_DelAction.cascade, Enum_DelAction.none);

		}

		/// <summary>
		/// Returns true or false and never throws. Every failure, whether from loading, saving or
		/// an exception, is recorded with SetErr and comes back as false.
		/// </summary>
		public bool ResetReferenceText(Enum_DataRef_RefType eRefType,string sParentObjId)
		{
			try
			{
				// Clears leftover rows and filters from an earlier call so they don't narrow or
				// add to this query.
				ClearValuesAndFilter();
				BOTable oBO = SubTable(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdfI"));
				// Two filters on the first sub-table restrict the main rows: the numeric value of
				// eRefType and the parent object id passed in as a string.
				oBO.SetFilter(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaWZfI"), (int)eRefType, D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdSR8"), null);
				oBO.SetFilter(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaWZDI"), sParentObjId, D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdYR8"), null);
				// On a load failure it returns false straight away. It does not call SetErr here,
				// so the error info is whatever GetList left.
				if(!GetList())
				{
					return false;
				}
				// Writes the same fixed value into one field of every loaded main row, as plain
				// text. With zero rows the loop does nothing, but Update2DB is still called.
				for (int i = 0; i < MainTable.RecordNum; i++)
				{
					MainTable.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdpR8"),D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYR7R"), i, false, null, Enum_FldValueState.plainText);
				}
				// Copies the table's error into the set so callers can read it from this object.
				if(!MainTable.Update2DB())
				{
					SetErr(MainTable.ErrInfo);
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				// A custom error message is built from a fixed prefix and ex.Message, so any
				// exception in the steps above becomes a false return instead of being thrown.
				SetErr(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaWZI") + ex.Message, CESEnum_ErrType.Customed);
				return false;
			}

		}

		/// <summary>
		/// Rebuilds the filter-condition expressions that refer to the given comma-separated ids,
		/// and optionally swaps a name inside them. Failures are reported through ThrowError, not
		/// through a return value.
		/// </summary>
		internal void RegisterCustomQueryRefs(string sObjIds,string sOldName = "",string sNewName = ""  )
		{
			// A null or empty id list is a silent no-op, and nothing is loaded or saved.
			if(string.IsNullOrEmpty(sObjIds))
			{
				return;
			}

			// Turns on renaming when either name is non-empty. For example, old "" with new "X"
			// gives true, and "" with "" gives false.
			bool bChgName = !(string.IsNullOrEmpty(sOldName) && string.IsNullOrEmpty(sNewName));

			// Resets the shared state before the condition sub-table is fetched and filtered.
			ClearValuesAndFilter();
			BOTable tbConds = SubTable(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaZe"));
			tbConds.SetFilter(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaWZfI"), (int)Enum_DataRef_RefType.eRefInRcCond, D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdAR8"));
			// Each item is passed to int.Parse, so an item that is not a number (including spaces
			// around a digit or an empty item from ",,") throws FormatException. For "5,7,9", 5
			// sets the filter and 7 and 9 are added to it.
			string[] arRcIds = sObjIds.Split(',');
			tbConds.SetFilter(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaWZDI"), int.Parse(arRcIds[0]), D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdHg8"));
			for (int i = 1;i < arRcIds.Length ;i++ )
			{
				tbConds.AddValue2Filter(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdgg8"), int.Parse(arRcIds[i]));
			}

			// GetList is called with explicit options, and its errors go through ThrowError.
			if(!GetList(false,false,"",false,D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhWI"),D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhWl"),false))
			{
				ThrowError(ErrInfo);
			}
			// With no matching main rows there are no ids to look up, so the method stops before
			// anything is joined or written.
			if( MainTable.RecordNum == 0 )
			{
				return ;
			}
			// Maps each main row's integer id to its text value so each condition row can find its
			// owner.
			Dictionary<int,string> dicRt = new Dictionary<int, string>();	
			string sRt = "";
			int iRtcId = 0;
			for (int i = 0; i < MainTable.RecordNum; i++)
			{
				iRtcId = MainTable.GetFldValue<int>(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdfI"), i);
				sRt = MainTable.GetFldValue<string>(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdqb"), i);
				// Dictionary.Add throws ArgumentException if two loaded rows share an id.
				dicRt.Add(iRtcId, sRt);
			}

			// Joined before the loop so that each iufnY5HnXc call below goes through one joiner
			// tied to m_oDba.
			TransactionJoiner oEtparUtil = new TransactionJoiner();
			oEtparUtil.JoinTrans(m_oDba);

			// One rule object is reused for every condition row. RtId and FilterCond are
			// overwritten before each PV6gZ5qSrl call.
			cRuleSelectRcId oSelectRc = new cRuleSelectRcId();
			int iRtFilterCondId = 0;
			string sFilterCond = "";
			string sExpFld  ="";
			for (int i = 0; i < tbConds.RecordNum; i++)
			{
				iRtFilterCondId = tbConds.GetFldValue<int>(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVd0X"), i);
				iRtcId = tbConds.GetFldValue<int>(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdqR8"), i);
				// The indexer throws KeyNotFoundException if a condition row points at an id that
				// was not loaded into dicRt.
				sRt = dicRt[iRtcId];
				sFilterCond = tbConds.GetFldText(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdFI"), i);
				// Rows with an empty condition are skipped. They are not rebuilt or registered,
				// but they are still part of the final Update2DB.
				if(! string.IsNullOrEmpty( sFilterCond))
				{
					// The renamed text is written back to the row before it is rebuilt, so the
					// saved condition and the rebuilt result match.
					if( bChgName)
					{
						sFilterCond = RulePubFunc.ReplaceNameInExpr(sFilterCond, sOldName, sNewName);
						tbConds.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdFI"), sFilterCond, i);
					}

					oSelectRc.RtId = sRt;
					oSelectRc.FilterCond = sFilterCond;
					// An empty result counts as failure, and the rule object's ErrInfo is
					// reported.
					sExpFld = oSelectRc.PV6gZ5qSrl(m_oConnState, sOldName, sNewName);
					if (string.IsNullOrEmpty(sExpFld))
					{
						ThrowError(oSelectRc.ErrInfo);
					}
					// Stores the rebuilt expression in the row that is saved below.
					tbConds.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVd7b"), sExpFld, i);
					// Records the rule's related Rtts, Rtfs, data tables and fields as
					// eRefInCustomQry references, keyed by the condition id in text form, along
					// with the owner's text value.
					oEtparUtil.iufnY5HnXc(Enum_DataRef_RefType.eRefInCustomQry, iRtFilterCondId.ToString(), oSelectRc.Rela.RelaRtts, oSelectRc.Rela.RelaRtfs, oSelectRc.Rela.RelaDataTables, oSelectRc.Rela.RelaDataFields, sRt);

				}
			}
			// A single save writes every changed condition row after the loop.
			if (!tbConds.Update2DB(-1, "", D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhW8")))
			{
				ThrowError(tbConds.ErrInfo);
			}
		}

		/// <summary>
		/// For each listed parent, rebuilds its lock expression and its delete-lock expression when
		/// their flags are set, and writes back the rule's outputs.
		/// </summary>
		internal void RegisterLockExpressionRefs(string sParentObjIds, string sOldName = "", string sNewName = "")
		{
			if (string.IsNullOrEmpty(sParentObjIds))
			{
				return;
			}
			ClearValuesAndFilter();
			// The first id sets the main-table filter and the remaining ids are added to it, so
			// "A,B" matches both A and B. The ids stay strings and are not parsed.
			string[] arRts = sParentObjIds.Split(',');
			MainTable.SetFilter(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdqb"), arRts[0], D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdYR8"), null);
			for (int i = 1; i < arRts.Length; i++)
			{
				MainTable.AddValue2Filter(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdpb"), arRts[i]);
			}
			// The key columns and the column list are loaded together, and only sCols is passed to
			// Update2DB at the end.
			string sKeyCols = D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhI");
			string sCols = D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhLV");
			// The load uses the key columns and sCols joined by a fixed separator, not every
			// field.
			if(!MainTable.GetList(false
				, sKeyCols + D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaWZg") + sCols
				, ""
				, false
				,0,false
				))
			{
				ThrowError(MainTable.ErrInfo);
			}
			// No matching rows means nothing to rebuild, so the method returns before any join.
			if( MainTable.RecordNum == 0 )
			{
				return ;
			}

			TransactionJoiner oEtparUtil = new TransactionJoiner();
			oEtparUtil.JoinTrans(m_oDba);

			// One rule object serves both branches and every row. Usage, FilterCond, Dts and
			// JoinCond are all set again before each call, so nothing carries over from an earlier
			// row.
			cRuleChgFormState oChgFormRule = new cRuleChgFormState();
			string sExpCode = "";
			string sFilterCond = "";
			string sExpFld = "";
			string sDts = "";
			string sRt = "";
			// A row can go through neither, one or both branches depending on its two flag fields.
			for (int i = 0; i < MainTable.RecordNum; i++)
			{
				sRt = MainTable.GetFldText(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdqb"), i);
				oChgFormRule.RtId = sRt;
				//-------- process lock expression
				if (MainTable.GetFldValue<int>(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVdRx"), i) == (int)Enum_BlnValue.blnTrue)
				{
					// Lock branch: reads the stored condition, join text and Dts from one group of
					// fields.
					sFilterCond = MainTable.GetFldText(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhSB"), i);
					sExpFld = MainTable.GetFldText(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhSb"), i);
					sDts = MainTable.GetFldText(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhTh"), i);
					oChgFormRule.Usage = Enum_esExpUseFor.esLockExp;
					oChgFormRule.FilterCond = sFilterCond;
					oChgFormRule.Dts = sDts;
					oChgFormRule.JoinCond = sExpFld;
					// PftLz4VZyL receives the old and new names. The branch then saves the rule's
					// FilterCond, JoinCond and Dts properties rather than the values read in, so
					// any change the call made to them is kept.
					sExpCode = oChgFormRule.PftLz4VZyL(m_oConnState, sOldName, sNewName);
					if (string.IsNullOrEmpty(sExpCode))
					{
						ThrowError(oChgFormRule.ErrInfo);
					}
					// The rebuilt values go into a different group of fields than the ones read
					// above.
					MainTable.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhUx"), oChgFormRule.FilterCond, i);
					MainTable.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhWB"), oChgFormRule.JoinCond, i);
					MainTable.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhWV"), oChgFormRule.Dts, i);
					MainTable.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhX9"), sExpCode, i);
					// The boolean TimeRelated is stored as 1 or 0.
					MainTable.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhXf"), oChgFormRule.TimeRelated ? 1 : 0, i);
					// Registers this row's references as eRefInLockExp, keyed by the row's text
					// value and with an empty final argument.
					oEtparUtil.iufnY5HnXc(Enum_DataRef_RefType.eRefInLockExp, sRt, oChgFormRule.Rela.RelaRtts, oChgFormRule.Rela.RelaRtfs, oChgFormRule.Rela.RelaDataTables, oChgFormRule.Rela.RelaDataFields, "");
				}
				//---------- process delete lock expression
				if (MainTable.GetFldValue<int>(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhXp"), i) == (int)Enum_BlnValue.blnTrue)
				{
					// Delete-lock branch: the same steps as the lock branch, but with
					// eslockDeleteExp usage and its own source fields.
					sFilterCond = MainTable.GetFldText(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhYR"), i);
					sExpFld = MainTable.GetFldText(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhYl"), i);
					sDts = MainTable.GetFldText(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhYx"), i);
					oChgFormRule.Usage = Enum_esExpUseFor.eslockDeleteExp;
					oChgFormRule.FilterCond = sFilterCond;
					oChgFormRule.Dts = sDts;
					oChgFormRule.JoinCond = sExpFld;
					// An empty result is again treated as failure, with the rule object's ErrInfo
					// reported.
					sExpCode = oChgFormRule.PftLz4VZyL(m_oConnState, sOldName, sNewName);
					if (string.IsNullOrEmpty(sExpCode))
					{
						ThrowError(oChgFormRule.ErrInfo);
					}
					MainTable.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhZh"), oChgFormRule.FilterCond, i);
					MainTable.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhZx"), oChgFormRule.JoinCond, i);
					MainTable.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhaB"), oChgFormRule.Dts, i);
					MainTable.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhaR"), sExpCode, i);
					MainTable.SetFldValue(D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaYhal"), oChgFormRule.TimeRelated ? 1 : 0, i);
					// The references are registered separately as eRefInLockDeleteExp, so one
					// parent can have both kinds.
					oEtparUtil.iufnY5HnXc(Enum_DataRef_RefType.eRefInLockDeleteExp, sRt, oChgFormRule.Rela.RelaRtts, oChgFormRule.Rela.RelaRtfs, oChgFormRule.Rela.RelaDataTables, oChgFormRule.Rela.RelaDataFields, "");

				}
			}
			// Saves every loaded row, passing the same sCols column list that was used when
			// loading.
			if (!MainTable.Update2DB(-1,D0E7UOxdGpUgsF3UGr.oBrvqEdXJyEE8dK2fF("aaaVd4X"),sCols) )
			{
				ThrowError(MainTable.ErrInfo);
			}

		}

	}
}
