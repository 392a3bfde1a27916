using System;
using MIDETRA.DTM.DeviceDTM.Presentation;
using MIDETRA.DTM.FDT.Runtime;

namespace MIDETRA.DTM.DeviceDTM.Business
{
    /// <summary>
    /// The driver's functions: the FDT function list of its form folder (DTMFunctions.xml), documentation from
    /// DTMDoc, its GUI control for functions with a GUI, and the description's invokable private functions.
    /// </summary>
    public class CDtmFunctionMan : CRTFunctionMan
    {
        public CDtmFunctionMan(CRTContext aRTContext) : base(aRTContext)
        {
        }

        private CRTDtmFunctions.CRTFunctionInfo GetFunctionInfo(CRTFunctionCall aFuncCall)
        {
            if (DtmFunctions.GetCachedFunctionInfo(aFuncCall.FunctionId) == null)
                GetFunctionsXML(aFuncCall.OperationPhase);
            return DtmFunctions.GetCachedFunctionInfo(aFuncCall.FunctionId);
        }

        /// <summary>The driver's UserControl (a CDtmActiveXInterface in the driver's assembly) for a function with GUI.</summary>
        public override Type GetActiveXControl(CRTFunctionCall aFuncCall)
        {
            CRTDtmFunctions.CRTFunctionInfo info = GetFunctionInfo(aFuncCall);
            if (info == null || !info.HasGui)
                return null;
            foreach (Type type in RTContext.DtmInterface.GetType().Assembly.GetTypes())
                if (type.IsSubclassOf(typeof(CDtmActiveXInterface)))
                    return type;
            return null;
        }

        public override string GetDocumentationXML(CRTFunctionCall aFuncCall)
        {
            return new CRTDtmDocumentation().CreateXML(RTContext, "DTMDoc", RTContext.DataModel.GetParameterList("", aFuncCall));
        }

        public override string GetFunctionsXML(CRTOperationPhase.RTDtmOperationPhase aOpPhase)
        {
            return DtmFunctions.CreateXML(RTContext, "DTMFunctions", aOpPhase);
        }

        /// <summary>
        /// Runs the description's private function for the function id (kind "invoke"); its changes are committed
        /// when it answers true, and the frame hears OnInvokedFunctionFinished.
        /// </summary>
        public override bool InvokeFunctionRequest(string aInvokeId, CRTFunctionCall aFuncCall)
        {
            CDtmDataModel model = (CDtmDataModel)RTContext.DataModel;
            foreach (CPrivateFunction function in model.Functions)
            {
                if (function.Kind != "invoke" || function.FunctionId != aFuncCall.FunctionId.ToString())
                    continue;
                CFunctionArgument[] args = model.BuildArguments(function, null, null);
                object result = model.RunFunction(function, args);
                bool success = result is bool && (bool)result;
                if (success)
                {
                    foreach (CFunctionArgument arg in args)
                        arg.Commit();
                    RTContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssValidModified;
                }
                RTContext.FDTContainer.OnInvokedFunctionFinished(aInvokeId, success);
                return true;
            }
            return false;
        }
    }
}
