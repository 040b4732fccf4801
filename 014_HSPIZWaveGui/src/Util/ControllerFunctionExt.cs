/*
 * Translates in both directions between lowercase string keys and EControllerFunction values. The
 * two switches list the same seven pairs, so GetKey(GetFunctionByKey(key)) returns the original
 * key for each of them. An unknown key or value throws ArgumentOutOfRangeException instead of
 * falling back to a default.
 */
using HSPI_ZWaveGui.Model.ZWave;
using System;

namespace HSPI_ZWaveGui.Util
{
    public static class ControllerFunctionExt
    {
        /// <summary>
        /// Gets the controller function enum from the string key
        /// </summary>
        /// <returns></returns>
        public static EControllerFunction GetFunctionByKey(string funcKey)
        {
            // Matching is exact and case-sensitive: "Add" or " add" throws instead of mapping to
            // Add.
            switch (funcKey)
            {
                case "add":
                    return EControllerFunction.Add;
                case "remove":
                    return EControllerFunction.Remove;
                case "addunsecure":
                    return EControllerFunction.AddUnsecure;
                case "nodetest":
                    return EControllerFunction.NodeTest;
                case "optimize":
                    return EControllerFunction.Optimize;
                case "optimizefull":
                    return EControllerFunction.OptimizeFull;
                case "restartinterface":
                    return EControllerFunction.RestartInterface;
                default:
                    throw new ArgumentOutOfRangeException(nameof(funcKey));
            }
        }

        public static string GetKey(this EControllerFunction controllerFunction)
        {
            switch (controllerFunction)
            {
                case EControllerFunction.Add:
                    return "add";
                case EControllerFunction.Remove:
                    return "remove";
                case EControllerFunction.AddUnsecure:
                    return "addunsecure";
                case EControllerFunction.NodeTest:
                    return "nodetest";
                case EControllerFunction.Optimize:
                    return "optimize";
                case EControllerFunction.OptimizeFull:
                    return "optimizefull";
                case EControllerFunction.RestartInterface:
                    return "restartinterface";
                default:
                    // Covers any enum value with no key here, such as a value cast from an
                    // arbitrary int.
                    throw new ArgumentOutOfRangeException(nameof(controllerFunction), controllerFunction, null);
            }
        }

    }
}
