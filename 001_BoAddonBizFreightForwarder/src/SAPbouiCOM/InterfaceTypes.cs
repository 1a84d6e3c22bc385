/*
 * Declares the managed view of a COM user-interface API: enums whose numeric values are passed to
 * the host, and ComImport interfaces for combo boxes, data sources, data-table rows and columns,
 * fields, forms, form items and matrices. None of these members has a body. The runtime forwards
 * every call to the host's COM object, and the marshaling attributes decide how arguments and
 * results cross that boundary. The interfaces lead into one another through their properties: a
 * form yields its items, an item yields a late-bound specific control, and a matrix yields its
 * columns. The TypeIdentifier attributes make these equivalent types, so matching declarations
 * embedded in other assemblies count as the same type.
 */
namespace SAPbouiCOM
{
	using System;
	using System.Reflection;
	using System.Runtime.InteropServices;
	using System.Collections;

	/// <summary>
	/// Type equivalence for this enum rests on the scope GUID and the full name given here, so both
	/// strings must stay exactly as written for the enum to unify with other embedded copies.
	/// </summary>
	[TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoOrderType")]
	[Guid("755E99FB-6675-4C20-A01E-57AEB6E677FB")]
	public enum BoOrderType
	{
		/// <summary>
		/// The values are implicit: selection order is 0 and row order is 1.
		/// IMatrix.GetNextSelectedRow uses selection order when the caller passes no order.
		/// </summary>
		ot_SelectionOrder,
		ot_RowOrder
	}

	[TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoSearchKey")]
	[Guid("2EC81AA9-90B4-48DA-8ECB-A1831B9B45D4")]
	public enum BoSearchKey
	{
		/// <summary>
		/// Tells Select and SelectExclusive how to read the Index argument; by-value is the default
		/// when none is given. The numbers are the host's.
		/// </summary>
		psk_ByValue = 1,
		psk_ByDescription = 2,
		/// <summary>
		/// This member is declared last but numbered 0, so default(BoSearchKey), for example an
		/// unassigned field, means psk_Index rather than the by-value default used by the optional
		/// parameters.
		/// </summary>
		psk_Index = 0
	}

	[Guid("26433FA4-6CB5-4A57-AD75-E0AD6564EA68")]
	[TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoStatusBarMessageType")]
	public enum BoStatusBarMessageType
	{
		/// <summary>
		/// Values are passed to the host as integers, so the explicit numbers matter: None is 0,
		/// then Warning 1, Error 2, Success 3.
		/// </summary>
		smt_None = 0,
		smt_Warning = 1,
		smt_Error,
		smt_Success
	}

	/// <summary>
	/// A bare TypeIdentifier leaves the Guid attribute alone to carry type identity. ComImport
	/// interfaces are dual by default, so calls go through the vtable in declaration order, and
	/// members here must not be reordered, added or removed.
	/// </summary>
	[Guid("BB08FCAE-635E-4CE9-B95F-909C77B1924D")]
	[TypeIdentifier]
	[ComImport]
	public interface IComboBox
	{
		[DispId(1)]
		ValidValues ValidValues
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(2)]
		ValidValue Selected
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		/// <summary>
		/// Index is marshaled as a VARIANT, so a string or an integer can be passed. The optional
		/// SearchKey default is compiled into each caller, so changing it here only affects code
		/// rebuilt afterwards.
		/// </summary>
		[DispId(3)]
		void Select([MarshalAs(UnmanagedType.Struct)][In] object Index, [In] BoSearchKey SearchKey = BoSearchKey.psk_ByValue);

		[DispId(50)]
		DataBind DataBind
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(51)]
		void SelectExclusive([MarshalAs(UnmanagedType.Struct)][In] object Index, [In] BoSearchKey SearchKey = BoSearchKey.psk_ByValue);

		[DispId(52)]
		bool Active { get; [param: In] set; }

		/// <summary>
		/// The property is read-only here; the BSTR returned by the host is converted to a managed
		/// string.
		/// </summary>
		[DispId(54)]
		string Value
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}
	}

	[Guid("9ADFD286-86EB-4A9B-83F7-F65592970A8D")]
	[TypeIdentifier]
	[ComImport]
	public interface IDBDataSource
	{
		[DispId(1)]
		string TableName
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		/// <summary>
		/// Conds defaults to null, which reaches the host as a null interface pointer.
		/// </summary>
		[DispId(20)]
		void Query([MarshalAs(UnmanagedType.Interface)][In] Conditions Conds = null);

		[DispId(21)]
		int Offset { get; [param: In] set; }

		[DispId(22)]
		int Size
		{
			get;
		}

		[DispId(25)]
		void RemoveRecord([In] int RecordNumber);

		[DispId(26)]
		void InsertRecord([In] int Position);

		[DispId(27)]
		void Clear();

		[DispId(32)]
		Fields Fields
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		/// <summary>
		/// Index is a VARIANT, as in the combo box, so a numeric or a string key can be passed,
		/// whichever the host accepts.
		/// </summary>
		[DispId(33)]
		void SetValue([MarshalAs(UnmanagedType.Struct)][In] object Index, [In] int RecordNumber, [MarshalAs(UnmanagedType.BStr)][In] string newVal);

		[DispId(34)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string GetValue([MarshalAs(UnmanagedType.Struct)][In] object Index, [In] int RecordNumber);
	}

	[DefaultMember("Item")]
	[Guid("408AC007-3CD8-47BC-B9BD-06FFE9B654F6")]
	[ComImport]
	[TypeIdentifier]
	public interface IDataColumns : IEnumerable
	{
		/// <summary>
		/// DispId 0 is the COM default member, which together with DefaultMember lets late-bound
		/// callers index the collection directly instead of calling Item.
		/// </summary>
		[DispId(0)]
		[return: MarshalAs(UnmanagedType.Interface)]
		DataColumn Item([MarshalAs(UnmanagedType.Struct)] object Index);

		[DispId(1)]
		int Count
		{
			get;
		}

		/// <summary>
		/// DataSize defaults to 254 when the caller omits it.
		/// </summary>
		[DispId(2)]
		[return: MarshalAs(UnmanagedType.Interface)]
		DataColumn Add([MarshalAs(UnmanagedType.BStr)][In] string UID, [In] BoFieldsType ColFieldType, [In] int DataSize = 254);
	}

	[TypeIdentifier]
	[Guid("80925060-672C-4778-95E2-64C7A6D0FFE9")]
	[ComImport]
	public interface IDataRows
	{
		[DispId(1)]
		int Count { get; }

		[DispId(2)]
		int Offset { get; [param: In] set; }

		/// <summary>
		/// With no argument, one row is added.
		/// </summary>
		[DispId(3)]
		void Add([In] int Count = 1);

		[DispId(5)]
		void Remove([In] int Index);
	}

	[Guid("D6A46D93-DD0A-482A-9197-FD13C6A30D43")]
	[TypeIdentifier]
	[ComImport]
	public interface IField
	{
		[DispId(3)]
		BoFieldsType Type
		{
			get;
		}

		[DispId(4)]
		int Size
		{
			get;
		}

		[DispId(5)]
		string Name
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}
	}

	[Guid("13B16DBD-4ECB-4986-AFED-06C3271F2264")]
	[TypeIdentifier]
	[DefaultMember("Item")]
	[ComImport]
	public interface IFields : IEnumerable
	{
		/// <summary>
		/// DispId -4 is the standard COM enumerator id. The custom marshaler wraps the host's
		/// IEnumVARIANT in an IEnumerator so foreach works, and new hides the inherited IEnumerable
		/// member with this marshaled one.
		/// </summary>
		[DispId(-4)]
		[return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
		new IEnumerator GetEnumerator();

		[DispId(0)]
		[return: MarshalAs(UnmanagedType.Interface)]
		Field Item([In][MarshalAs(UnmanagedType.Struct)] object Index);

		[DispId(1)]
		int Count { get; }
	}

	[Guid("50BA08F8-4392-4395-B35A-50C93CA91A0C")]
	[TypeIdentifier]
	[DefaultMember("Items")]
	[ComImport]
	public partial interface IForm
	{
		/// <summary>
		/// Because Items has DispId 0 and is the DefaultMember, a late-bound caller that indexes
		/// the form directly reaches it.
		/// </summary>
		[DispId(0)]
		Items Items
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1)]
		DataSource DataSources
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(11)]
		string Title
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(14)]
		bool Visible { get; [param: In] set; }

		[DispId(17)]
		BoFormMode Mode { get; [param: In] set; }

		[DispId(18)]
		int PaneLevel { get; [param: In] set; }

		[DispId(50)]
		void Select();

		[DispId(51)]
		void Close();

		[DispId(52)]
		void Refresh();

		[DispId(53)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string GetAsXML();

		[DispId(54)]
		string UniqueID
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(56)]
		void Freeze([In] bool newVal);

		[DispId(63)]
		string TypeEx
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(66)]
		BusinessObject BusinessObject
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(68)]
		DataBrowser DataBrowser
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(69)]
		ChooseFromListCollection ChooseFromLists
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(70)]
		FormSettings Settings
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(71)]
		bool IsSystem { get; }

		[DispId(72)]
		string ActiveItem
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}
	}

	[Guid("02B99871-8ACD-446E-A24F-7645E7DF4B70")]
	[TypeIdentifier]
	[DefaultMember("Item")]
	[ComImport]
	public interface IForms : IEnumerable
	{
		[DispId(0)]
		[return: MarshalAs(UnmanagedType.Interface)]
		Form Item([In][MarshalAs(UnmanagedType.Struct)] object Index);

		/// <summary>
		/// This follows the same enumerator pattern as IFields, so foreach over the open forms goes
		/// through the custom marshaler.
		/// </summary>
		[DispId(-4)]
		[return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
		new IEnumerator GetEnumerator();

		[DispId(53)]
		Form ActiveForm
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}
	}

	[Guid("97702124-F229-4A00-A798-7FC584049EF9")]
	[TypeIdentifier]
	[DefaultMember("Specific")]
	[ComImport]
	public partial interface IItem
	{
		/// <summary>
		/// The control comes back as IDispatch and is typed dynamic, so its members are resolved at
		/// run time; a wrong member name fails only when the call runs, not at compile time.
		/// </summary>
		[DispId(0)]
		dynamic Specific
		{
			[return: MarshalAs(UnmanagedType.IDispatch)]
			get;
		}

		[DispId(1)]
		int Top { get; [param: In] set; }

		[DispId(2)]
		int Left { get; [param: In] set; }

		[DispId(3)]
		int Height { get; [param: In] set; }

		[DispId(4)]
		int Width { get; [param: In] set; }

		[DispId(5)]
		bool Visible { get; [param: In] set; }

		[DispId(11)]
		int FromPane { get; [param: In] set; }

		[DispId(12)]
		int ToPane { get; [param: In] set; }

		[DispId(16)]
		bool Enabled { get; [param: In] set; }

		[DispId(17)]
		BoFormItemTypes Type
		{
			get;
		}

		[DispId(18)]
		string UniqueID
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(19)]
		string LinkTo
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		/// <summary>
		/// ClickType defaults to ct_Regular when omitted.
		/// </summary>
		[DispId(200)]
		void Click([In] BoCellClickType ClickType = BoCellClickType.ct_Regular);

		[DispId(206)]
		int BackColor { get; [param: In] set; }
	}

	[TypeIdentifier]
	[DefaultMember("Columns")]
	[Guid("DD7804DC-811B-4829-8E87-2F5C061EE59C")]
	[ComImport]
	public interface IMatrix
	{
		[DispId(0)]
		Columns Columns
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1)]
		int RowCount
		{
			get;
		}

		/// <summary>
		/// With no arguments, one row is added and Position is sent to the host as -1.
		/// </summary>
		[DispId(10)]
		void AddRow([In] int RowCount = 1, [In] int Position = -1);

		[DispId(11)]
		void DeleteRow([In] int RowNum);

		[DispId(12)]
		void Clear();

		[DispId(13)]
		void AutoResizeColumns();

		[DispId(14)]
		void SelectRow([In] int RowNum, [In] bool Select, [In] bool MultiSelect);

		/// <summary>
		/// Both arguments are optional: FirstRow starts at 0, and rows are reported in selection
		/// order unless ot_RowOrder is passed.
		/// </summary>
		[DispId(16)]
		int GetNextSelectedRow([In] int FirstRow = 0, [In] BoOrderType OrderType = BoOrderType.ot_SelectionOrder);

		[DispId(20)]
		void GetLineData([In] int RowNum);

		[DispId(21)]
		void SetLineData([In] int RowNum);

		[DispId(22)]
		int VisualRowCount { get; }

		[DispId(25)]
		void LoadFromDataSource();

		[DispId(26)]
		void FlushToDataSource();

		/// <summary>
		/// The cell control comes back as IDispatch inside an object, so callers cast it or use
		/// dynamic. The column index is a VARIANT and may be given as an integer or a string.
		/// </summary>
		[DispId(29)]
		[return: MarshalAs(UnmanagedType.IDispatch)]
		object GetCellSpecific([In][MarshalAs(UnmanagedType.Struct)] object vClumnIndex, [In] int lRowIndex);

		/// <summary>
		/// DispId 61 is declared before 60 because vtable position follows declaration order, not
		/// DispId, so this order must be kept.
		/// </summary>
		[DispId(61)]
		void SetCellWithoutValidation([In] int RowNum, [In][MarshalAs(UnmanagedType.BStr)] string strColUID, [In][MarshalAs(UnmanagedType.BStr)] string Value);

		[DispId(60)]
		CommonSetting CommonSetting
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(77)]
		[return: MarshalAs(UnmanagedType.Interface)]
		CellPosition GetCellFocus();

		[DispId(78)]
		void SetCellFocus([In] int rowIndex, [In] int ColumnIndex);

		/// <summary>
		/// bRebuildMatrix defaults to false when omitted.
		/// </summary>
		[DispId(80)]
		void LoadFromDataSourceEx([In] bool bRebuildMatrix = false);
	}
}
