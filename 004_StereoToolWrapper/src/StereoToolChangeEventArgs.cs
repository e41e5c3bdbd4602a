/*
 * Holds the licence, bypass and CPU values that are sent when polled processor state changes.
 */
using System;

public class StereoToolChangeEventArgs : System.EventArgs
{
    public bool LicenceFeaturesValid { get; set; }
    public bool ProcessorBypass { get; set; }
    public string ProcessorCPU { get; set; }
}
