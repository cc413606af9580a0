/*
 * Reads the EntityTypeString expression recorded for an XPObjectSource in the parsed designer
 * declarations, resolves the type it names and sets that type as the source's entity type. A
 * missing expression or an unresolved type leaves the source unchanged.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using DevExpress.Xpo;
using DevExpress.XtraReports.Design.NetCore.Designers;
using DevExpress.XtraReports.Design.NetCore.Services;
using System.Security.Cryptography;

namespace DevExpress.XtraReports.Design.NetCore.Helpers {
    internal class CRXPObjectSourceHelper {
        public static void AssignEntityType(XPObjectSource dataSource, IDictionary<string, string> declarations, CRTypeResolutionService typeResolutionService) {
            string value = CRDesignFileHelper.GetRootPropertyExpressionValue(declarations, dataSource.Name, "EntityTypeString");
            if(string.IsNullOrWhiteSpace(value)) return;
            // Every quoted literal is captured, so an expression such as "My.Data." + "Order"
            // yields the name My.Data.Order.
            Regex regex = new Regex("\"(.+?)\""); // text between ""
            MatchCollection matchCollection = regex.Matches(value);
            string typeName = string.Concat(matchCollection.Cast<Match>().Select(x => x.Groups[1].Value));// typeof is made from pieces. To avoid splitting by pieces we join them before passing to resolver
            var type = typeResolutionService.GetType(typeName);
            if(type == null) return;
            dataSource.EntityType = new CRXPObjectClassInfo(type);
        }
    }
}
