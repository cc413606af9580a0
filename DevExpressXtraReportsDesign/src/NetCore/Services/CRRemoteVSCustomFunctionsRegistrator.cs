/*
 * Registers the custom expression functions and aggregates reported by the remote designer server
 * so the expression editor can list and check them. LoadFunctionsCore fetches CustomFunctionInfo
 * records once, splits them by IsAggregate, and turns each into one of four stub classes chosen by
 * IsBrowsable and IsFormattable. Each stub is stored with its scope. Stubs answer name, operand
 * counts, description and display data from the info record. Result type, formatting and operand
 * type checks are forwarded to the server, keyed by the function's hash. Evaluation members throw
 * NotSupportedException.
 */
using DevExpress.Data.Filtering;
using DevExpress.DataAccess.ExpressionEditor;
using DevExpress.Utils;
using DevExpress.XtraPrinting.Native;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using System;
using System.ComponentModel.Design;
using System.Linq;

namespace DevExpress.XtraReports.Design.NetCore.Services {
    class CRRemoteVSCustomFunctionsRegistrator : VSCustomFunctionsRegistratorBase {
        /// <summary>
        /// Yields null when the launcher is not registered or its wrapper does not implement
        /// IRemoteCustomFunctionService.
        /// </summary>
        IRemoteCustomFunctionService CustomFunctionsService {
            get {
                var vsi = ServiceProvider.GetService<ExternalDesignerToolLauncher>();
                var serverWrapper = vsi?.ExternalDesignerToolWrapper;
                return serverWrapper as IRemoteCustomFunctionService;
            }
        }
        public CRRemoteVSCustomFunctionsRegistrator(IServiceProvider serviceProvider) : base(serviceProvider) {
        }
        protected override void LoadFunctionsCore() {
            // A missing service or a null result both become an empty sequence, so nothing is
            // registered instead of failing.
            var funcs = CustomFunctionsService?.LoadCustomFunctions() ?? Enumerable.Empty<CustomFunctionInfo>();
            var functions = from x in funcs where !x.IsAggregate select Tuple.Create(ToCustomFunction(x), x.Scope);
            StoreFunctions(functions);
            var aggregates = from x in funcs where x.IsAggregate select Tuple.Create(ToCustomAggregate(x), x.Scope);
            StoreAggregates(aggregates);
        }
        /// <summary>
        /// Picks the stub from two flags. For example, IsBrowsable true and IsFormattable false
        /// gives VSCustomFunctionOperatorBrowsableStub, and both false gives the plain
        /// VSCustomFunctionOperatorStub.
        /// </summary>
        ICustomFunctionOperator ToCustomFunction(CustomFunctionInfo info) {
            if (info.IsBrowsable) {
                if (!info.IsFormattable) return new VSCustomFunctionOperatorBrowsableStub(info, ServiceProvider);
                return new VSCustomFunctionOperatorBrowsableFormattableStub(info, ServiceProvider);
            } else {
                if (!info.IsFormattable) return new VSCustomFunctionOperatorStub(info, ServiceProvider);
                return new VSCustomFunctionOperatorFormattableStub(info, ServiceProvider);
            }
        }
        ICustomAggregate ToCustomAggregate(CustomFunctionInfo info) {
            if (info.IsBrowsable) {
                if (!info.IsFormattable) return new VSCustomAggregateBrowsableStub(info, ServiceProvider);
                return new VSCustomAggregateBrowsableFormattableStub(info, ServiceProvider);
            } else {
                if (!info.IsFormattable) return new VSCustomAggregateStub(info, ServiceProvider);
                return new VSCustomAggregateFormattableStub(info, ServiceProvider);
            }
        }
        /// <summary>
        /// Shared base for every stub. It keeps the info record and exposes the metadata and
        /// remote-backed members that the function and aggregate interfaces expect.
        /// </summary>
        class VSCustomFunctionStubBase {
            protected CustomFunctionInfo Info { get; }
            protected IServiceProvider ServiceProvider { get; }
            /// <summary>
            /// Expects the launcher to be registered, since vsi is dereferenced without a null
            /// check.
            /// </summary>
            protected IRemoteCustomFunctionService CustomFunctionService {
                get {
                    var vsi = ServiceProvider.GetService<ExternalDesignerToolLauncher>();
                    var serverWrapper = vsi.ExternalDesignerToolWrapper;
                    return serverWrapper as IRemoteCustomFunctionService;
                }
            }
            /// <summary>
            /// Copied from info at construction; every remote call identifies the function by this
            /// hash only.
            /// </summary>
            protected int CustomFunctionHash { get; }
            public string Name { get { return Info.Name; } }
            public int MinOperandCount { get { return Info.MinOperandCount; } }
            public int MaxOperandCount { get { return Info.MaxOperandCount; } }
            public string Description { get { return Info.Description; } }
            public VSCustomFunctionStubBase(CustomFunctionInfo info, IServiceProvider serviceProvider) {
                Info = info;
                CustomFunctionHash = info.Hash;
                ServiceProvider = serviceProvider;
            }
            /// <summary>
            /// Operand types go to the server as full names, for example typeof(int) becomes
            /// "System.Int32". The returned type name is resolved through the designer's
            /// ITypeResolutionService.
            /// </summary>
            public Type ResultType(params Type[] operands) {
                string[] args = operands.Select(x => x.FullName).ToArray();
                string typeName = CustomFunctionService.CustomFunctionGetResultType(CustomFunctionHash, args);
                ITypeResolutionService trs = ServiceProvider.GetService<ITypeResolutionService>();
                return trs.GetType(typeName);
            }
            public string Format(Type providerType, params string[] operands) {
                return CustomFunctionService.CustomFunctionFormat(CustomFunctionHash, providerType.FullName, operands);
            }
            /// <summary>
            /// A MaxOperandCount of -1 means no limit and accepts any count, even one below
            /// MinOperandCount. With Min 1 and Max 3, a count of 0 fails, 2 passes and 5 fails.
            /// </summary>
            public bool IsValidOperandCount(int count) {
                if (MaxOperandCount == -1)
                    return true;
                return count >= MinOperandCount && count <= MaxOperandCount;
            }
            public bool IsValidOperandType(int operandIndex, int operandCount, Type type) {
                return CustomFunctionService.CustomFunctionIsValidOperandType(CustomFunctionHash, operandIndex, operandCount, type.FullName);
            }
        }
        class VSCustomFunctionOperatorStub : VSCustomFunctionStubBase, ICustomFunctionOperator, ICustomFunctionCategory {
            public string FunctionCategory { get { return Info.FunctionCategory; } }
            public VSCustomFunctionOperatorStub(CustomFunctionInfo info, IServiceProvider serviceProvider) : base(info, serviceProvider) {
            }
            /// <summary>
            /// Functions cannot be run through these stubs; only their description is available at
            /// design time.
            /// </summary>
            object ICustomFunctionOperator.Evaluate(params object[] operands) {
                throw new NotSupportedException();
            }
        }
        class VSCustomFunctionOperatorBrowsableStub : VSCustomFunctionOperatorStub, ICustomFunctionDisplayAttributes, ICustomFunctionOperatorBrowsable {
            public FunctionCategory Category { get { return Info.Category; } }
            public string DisplayName { get { return Info.DisplayName; } }
            public object Image { get { return Info.Image; } }
            public VSCustomFunctionOperatorBrowsableStub(CustomFunctionInfo info, IServiceProvider serviceProvider) : base(info, serviceProvider) {
                // Checks that the info really is browsable, so a stub never claims display
                // attributes the record lacks.
                Guard.ArgumentMatch(info, "info", x => x.IsBrowsable);
            }
        }
        class VSCustomFunctionOperatorFormattableStub : VSCustomFunctionOperatorStub, ICustomFunctionOperatorFormattable {
            public VSCustomFunctionOperatorFormattableStub(CustomFunctionInfo info, IServiceProvider serviceProvider) : base(info, serviceProvider) {
                Guard.ArgumentMatch(info, "info", x => x.IsFormattable);
            }
        }
        class VSCustomFunctionOperatorBrowsableFormattableStub : VSCustomFunctionOperatorBrowsableStub, ICustomFunctionOperatorFormattable {
            public VSCustomFunctionOperatorBrowsableFormattableStub(CustomFunctionInfo info, IServiceProvider serviceProvider)
                : base(info, serviceProvider) {
                // Repeats the browsable check already done by the base constructor, then adds the
                // formattable check.
                Guard.ArgumentMatch(info, "info", x => x.IsBrowsable);
                Guard.ArgumentMatch(info, "info", x => x.IsFormattable);
            }
        }
        class VSCustomAggregateStub : VSCustomFunctionStubBase, ICustomAggregate {
            public VSCustomAggregateStub(CustomFunctionInfo info, IServiceProvider serviceProvider) : base(info, serviceProvider) {
            }
            /// <summary>
            /// Like the function stubs, the aggregate stubs cannot create contexts, process rows or
            /// return results.
            /// </summary>
            object ICustomAggregate.CreateEvaluationContext() {
                throw new NotSupportedException();
            }
            object ICustomAggregate.GetResult(object context) {
                throw new NotSupportedException();
            }
            bool ICustomAggregate.Process(object context, object[] operands) {
                throw new NotSupportedException();
            }
        }
        class VSCustomAggregateFormattableStub : VSCustomAggregateStub, ICustomAggregateFormattable {
            public VSCustomAggregateFormattableStub(CustomFunctionInfo info, IServiceProvider serviceProvider)
                : base(info, serviceProvider) {
                Guard.ArgumentMatch(info, "info", x => x.IsFormattable);
            }
        }
        class VSCustomAggregateBrowsableStub : VSCustomAggregateStub, ICustomAggregateBrowsable {
            public VSCustomAggregateBrowsableStub(CustomFunctionInfo info, IServiceProvider serviceProvider)
                : base(info, serviceProvider) {
                Guard.ArgumentMatch(info, "info", x => x.IsBrowsable);
            }
        }
        class VSCustomAggregateBrowsableFormattableStub : VSCustomAggregateBrowsableStub, ICustomAggregateFormattable {
            public VSCustomAggregateBrowsableFormattableStub(CustomFunctionInfo info, IServiceProvider serviceProvider)
                : base(info, serviceProvider) {
                Guard.ArgumentMatch(info, "info", x => x.IsBrowsable);
                Guard.ArgumentMatch(info, "info", x => x.IsFormattable);
            }
        }
    }
}
