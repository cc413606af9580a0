/*
 * InsertWarning is the first member, so it is zero and the default.
 */
namespace DevExpress.XtraReports.Import {
	public enum UnrecognizedFunctionBehavior {
		InsertWarning,
		Ignore
	}
}
