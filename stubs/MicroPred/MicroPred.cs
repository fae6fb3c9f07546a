// Stand-in for MicroPred.clsNetwork, the third-party COM neural network that 084 CARM2R3 uses
// (interop names: the interface clsNetwork and its coclass clsNetworkClass). The vendor's
// runtime and network format are not available, so no network ever loads: Load_Network answers
// with a nonzero status (file missing, or a format this stand-in cannot read), Nbr_Inputs stays
// 0, and Process_Natural_Data on an unloaded network leaves the outputs as they are and answers
// with a nonzero status, as the runtime does without a network.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace MicroPred
{
    public interface clsNetwork
    {
        int Load_Network(string sNetworkFile);
        int Unload_Network();
        short Nbr_Inputs { get; }
        object Input_Labels(short nIndex);
        int Process_Natural_Data(ref double[] adInputs, ref double[] adOutputs);
    }

    [ProgId("MicroPred.clsNetwork")]
    [Guid("7B0C5D1E-3C55-4E38-9B7E-2B5F0E3A9C11")]
    public class clsNetworkClass : clsNetwork
    {
        /// <summary>Load status: the network file does not exist.</summary>
        public const int STATUS_FILE_NOT_FOUND = 53;
        /// <summary>Load status: the file is not a network this runtime can read.</summary>
        public const int STATUS_BAD_FORMAT = 321;
        /// <summary>Process status: no network is loaded.</summary>
        public const int STATUS_NOT_LOADED = 91;

        private string msNetworkFile;

        public int Load_Network(string sNetworkFile)
        {
            msNetworkFile = null;
            if (string.IsNullOrEmpty(sNetworkFile) || !File.Exists(sNetworkFile))
                return STATUS_FILE_NOT_FOUND;
            // The vendor's network format is not known here: no file is a readable network.
            return STATUS_BAD_FORMAT;
        }

        public int Unload_Network()
        {
            msNetworkFile = null;
            return 0;
        }

        public short Nbr_Inputs
        {
            get { return 0; }
        }

        public object Input_Labels(short nIndex)
        {
            throw new COMException("No network is loaded.", unchecked((int)0x80004005));
        }

        public int Process_Natural_Data(ref double[] adInputs, ref double[] adOutputs)
        {
            return msNetworkFile == null ? STATUS_NOT_LOADED : 0;
        }
    }
}
