// Stand-in for the tool library 2020AddIns.dll, whose tools would outgrow all their callers. It holds
// only the class that a run can reach past the licence: PLinker, which UpdatePLinker runs even when
// the licence is refused. It shows the mode text it was handed and returns Result.Succeeded.
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace Revit.GARRILOR
{
    public class PLinker : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            Console.WriteLine("PLinker: " + message);
            return Result.Succeeded;
        }
    }
}
