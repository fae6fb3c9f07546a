/*
 * Reply to a BuildGroup request: the success flag and fault from TELDARELResult plus the symbols
 * of the built group. The default constructor repeats the base defaults, and the other constructor
 * passes both values through, leaving Symbols null.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.ServiceModel;
using ZenveLor;
using VelnoMex;

namespace TELDAREL.AnalyticsServer
{
    [DataContract]
    public class BuildGroupResult : TELDARELResult
    {
        [DataMember]
        public List<ExtendedSymbolInfo> Symbols;

        public BuildGroupResult()
            : base()
        {
            try
            {
                this.Succeeded = false;
                this.Exception = null;
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }

        public BuildGroupResult(Boolean bSucceeded, FaultException oException)
            : base(bSucceeded, oException)
        {

        }
    }
}
