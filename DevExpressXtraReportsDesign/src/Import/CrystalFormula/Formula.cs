/*
 * Holds the parts of one imported formula: a criteria statement, a calculation directive, and the
 * parameter and formula operands it refers to.
 */
using System.Collections.Generic;
using DevExpress.Data.Filtering;

namespace DevExpress.XtraReports.Design.Import.CrystalFormula {
    public class Formula {
        public CriteriaOperator Statement { get; set; }
        public FormulaCalculationDirective Directive { get; set; }
        public List<OperandParameter> Parameters { get; set; }
        public List<OperandProperty> Formulae { get; set; }
    }
}
