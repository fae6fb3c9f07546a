namespace MSOutl
{
    /// <summary>
    /// The cleanup that Dispose runs: every sink still advised is unadvised, and the connection
    /// point is released, so the control holds no more handlers of this provider.
    /// </summary>
    sealed internal partial class OutlineEvents_EventProvider
    {
#pragma warning disable CS0465
        private void Finalize()
#pragma warning restore CS0465
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    foreach (OutlineEvents_SinkHelper sinkHelper in m_aEventSinkHelpers)
                    {
                        m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                    }
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
    }
}
