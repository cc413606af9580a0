/*
 * Declares COM interop types for driving Access through automation: enumerations of Access
 * constants, and imported interfaces that expose a small set of members such as control geometry,
 * names, group levels, form commands and hyperlink addresses. None of the interfaces is
 * implemented here; their objects come from COM, and every call crosses the COM boundary. For the
 * interfaces declared InterfaceIsIDispatch, each member is bound by its DispId, so those numbers,
 * not member order or C# names, decide which Access member runs.
 */
using System;
using System.Runtime.InteropServices;

// Type library imports

namespace DevExpress.XtraReports.Import.Interop.Access
{
	// Enumerations

	public enum AcCloseSave : int
	{
		acSavePrompt = 0,
		acSaveYes = 1,
		acSaveNo = 2

	}

	/// <summary>
	/// The values cross COM as plain ints, so each member must keep its number. Declaration order
	/// does not matter, and the codes run from 100 to 124 with gaps, so compare against members
	/// rather than ranges.
	/// </summary>
	public enum AcControlType : int
	{
		acBoundObjectFrame = 108,
		acCheckBox = 106,
		acComboBox = 111,
		acCommandButton = 104,
		acCustomControl = 119,
		acImage = 103,
		acLabel = 100,
		acLine = 102,
		acListBox = 110,
		acObjectFrame = 114,
		acOptionButton = 105,
		acOptionGroup = 107,
		acPage = 124,
		acPageBreak = 118,
		acRectangle = 101,
		acSubform = 112,
		acTabCtl = 123,
		acTextBox = 109,
		acToggleButton = 122
	}

	/// <summary>
	/// This is the type of OpenForm's DataMode parameter. It has a negative member, and
	/// default(AcFormOpenDataMode) is acFormAdd, not acFormPropertySettings.
	/// </summary>
	public enum AcFormOpenDataMode : int
	{
		acFormAdd = 0,
		acFormEdit = 1,
		acFormPropertySettings = -1,
		acFormReadOnly = 2
	}

	public enum AcFormView : int
	{
		acNormal = 0,
		acDesign = 1,
		acPreview = 2,
		acFormDS = 3,
		acFormPivotTable = 4,
		acFormPivotChart = 5

	}

	/// <summary>
	/// default(AcObjectType) is acTable (0), not acDefault (-1). DoCmd.Close takes this type.
	/// </summary>
	public enum AcObjectType : int
	{
		acDataAccessPage = 6,
		acDefault = -1,
		acDiagram = 8,
		acForm = 2,
		acFunction = 10,
		acMacro = 4,
		acModule = 5,
		acQuery = 1,
		acReport = 3,
		acServerView = 7,
		acStoredProcedure = 9,
		acTable = 0

	}

	public enum AcQuitOption : int
	{
		acQuitPrompt = 0,
		acQuitSaveAll = 1,
		acQuitSaveNone = 2
	}

	/// <summary>
	/// Group-level sections continue the numbering: the level n header is 3 + 2n and its footer is
	/// 4 + 2n, so the level 2 header is 3 + 4 = 7.
	/// </summary>
	public enum AcSection : int
	{
		acDetail = 0,
		acHeader = 1,
		acFooter = 2,
		acPageHeader = 3,
		acPageFooter = 4,
		acGroupLevel1Header = 5,
		acGroupLevel1Footer = 6,
		acGroupLevel2Header = 7,
		acGroupLevel2Footer = 8
	}

	public enum AcView : int
	{
		acViewNormal = 0,
		acViewDesign = 1,
		acViewPreview = 2,
		acViewPivotTable = 3,
		acViewPivotChart = 4

	}

	public enum AcWindowMode : int
	{
		acWindowNormal = 0,
		acHidden = 1,
		acIcon = 2,
		acDialog = 3
	}

	/// <summary>
	/// DispId 0 makes the indexer the default member. Its var argument is passed as an object, and
	/// Count gives the number of items.
	/// </summary>
	[ComImport]
	[Guid("DDBD4001-44D5-11D1-98C0-006008197D41")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface AllObjects
	{
		[DispId(0)]
		AccessObject this[object var] { [DispId(0)] [return: MarshalAs(UnmanagedType.Interface)] get; }

		[DispId(2001)]
		int Count { [DispId(2001)] get; }

	}

	[ComImport]
	[Guid("ABE316B1-3FF6-11D1-98BD-006008197D41")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface AccessObject
	{
		[DispId(-2147418112)]
		string Name { [DispId(-2147418112)] [return: MarshalAs(UnmanagedType.BStr)] get; }

	}

	/// <summary>
	/// Left, Top, Width and Height use the same DispIds (54, 141, 150, 44) as on CheckBox, and they
	/// are also shorts.
	/// </summary>
	[ComImport]
	[TypeLibType((short)4176)]
	[Guid("3B06E958-E47C-11CD-8701-00AA003F0F07")]
	public interface BoundObjectFrame
	{
		[DispId(54)]
		short Left { [DispId(54)] get; [DispId(54)] [param: In] set; }

		[DispId(141)]
		short Top { [DispId(141)] get; [DispId(141)] [param: In] set; }

		[DispId(150)]
		short Width { [DispId(150)] get; [DispId(150)] [param: In] set; }

		[DispId(44)]
		short Height { [DispId(44)] get; [DispId(44)] [param: In] set; }

	}

	/// <summary>
	/// Each setter is marked In, so an assignment writes to the Access control. BorderStyle and
	/// BorderWidth are bytes, and BorderColor is an int.
	/// </summary>
	[ComImport]
	[Guid("3B06E954-E47C-11CD-8701-00AA003F0F07")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface CheckBox
	{
		[DispId(8)]
		int BorderColor { [DispId(8)] get; [DispId(8)] [param: In] set; }

		[DispId(9)]
		byte BorderStyle { [DispId(9)] get; [DispId(9)] [param: In] set; }

		[DispId(10)]
		byte BorderWidth { [DispId(10)] get; [DispId(10)] [param: In] set; }

		[DispId(27)]
		string ControlSource { [DispId(27)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(27)] [param: In] [param: MarshalAs(UnmanagedType.BStr)] set; }

		[DispId(44)]
		short Height { [DispId(44)] get; [DispId(44)] [param: In] set; }

		[DispId(54)]
		short Left { [DispId(54)] get; [DispId(54)] [param: In] set; }

		[DispId(141)]
		short Top { [DispId(141)] get; [DispId(141)] [param: In] set; }

		[DispId(148)]
		bool Visible { [DispId(148)] get; [DispId(148)] [param: In] set; }

		[DispId(150)]
		short Width { [DispId(150)] get; [DispId(150)] [param: In] set; }

		[DispId(-2147418112)]
		string Name { [DispId(-2147418112)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(-2147418112)] [param: In] [param: MarshalAs(UnmanagedType.BStr)] set; }

	}

	[ComImport]
	[Guid("26B96540-8F8E-101B-AF4E-00AA003F0F07")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface Control
	{
		/// <summary>
		/// Name uses the same DispId here as on AccessObject, CheckBox and Form.
		/// </summary>
		[DispId(-2147418112)]
		string Name { [DispId(-2147418112)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(-2147418112)] [param: In] [param: MarshalAs(UnmanagedType.BStr)] set; }

	}

	/// <summary>
	/// Callers may leave out parameters marked Optional. Parameters marshalled as Struct travel as
	/// VARIANTs, so they take strings or other values.
	/// </summary>
	[ComImport]
	[Guid("C547E760-9658-101B-81EE-00AA004750E2")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface DoCmd
	{
		[DispId(1005)]
		void Close([In, Optional] AcObjectType ObjectType, [In, Optional, MarshalAs(UnmanagedType.Struct)] object ObjectName, [In, Optional] AcCloseSave Save);

		[DispId(1007)]
		void DoMenuItem([In, MarshalAs(UnmanagedType.Struct)] object MenuBar, [In, MarshalAs(UnmanagedType.Struct)] object MenuName, [In, MarshalAs(UnmanagedType.Struct)] object Command, [In, Optional] [MarshalAs(UnmanagedType.Struct)] object Subcommand, [In, Optional] [MarshalAs(UnmanagedType.Struct)] object Version);

		[DispId(1019)]
		void OpenForm([In, MarshalAs(UnmanagedType.Struct)] object FormName, [In, Optional] AcFormView View, [In, Optional] [MarshalAs(UnmanagedType.Struct)] object FilterName, [In, Optional] [MarshalAs(UnmanagedType.Struct)] object WhereCondition, [In, Optional] AcFormOpenDataMode DataMode, [In, Optional] AcWindowMode WindowMode, [In, Optional] [MarshalAs(UnmanagedType.Struct)] object OpenArgs);

	}

	[ComImport]
	[Guid("3F4A878E-C395-11D3-8D1F-0050048383FB")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface Form
	{
		[DispId(-2147418112)]
		string Name { [DispId(-2147418112)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(-2147418112)] [param: In] [param: MarshalAs(UnmanagedType.BStr)] set; }

	}

	/// <summary>
	/// ControlSource shares DispId 27 with CheckBox.ControlSource, and SortOrder is typed as a
	/// bool.
	/// </summary>
	[ComImport]
	[Guid("331FDD27-CF31-11CD-8701-00AA003F0F07")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface GroupLevel
	{
		[DispId(27)]
		string ControlSource { [DispId(27)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(27)] [param: In] [param: MarshalAs(UnmanagedType.BStr)] set; }

		[DispId(174)]
		bool SortOrder { [DispId(174)] get; [DispId(174)] [param: In] set; }

	}

	/// <summary>
	/// Address is declared as a get_Address method rather than a property, so callers invoke it
	/// directly. The BStr return arrives as a .NET string.
	/// </summary>
	[ComImport]
	[Guid("50D56611-60AC-11CF-82C9-00AA004B9FE6")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface Hyperlink
	{
		[DispId(2183)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string get_Address();
	}

}
