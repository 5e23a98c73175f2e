/*
 * Shared types for the rest of the program: a two-value visual state with a delegate to request
 * it, message callback delegates with and without a sender, a summary of synced and unsynced file
 * counts with a report file name, and the option set passed around as one value.
 */
using System;
using System.Windows;
using System.Runtime.CompilerServices;
using System.Windows.Threading;
using System.Runtime;
using System.Windows.Media.Effects;
using System.Windows.Controls;
using DotNetWrappers;
using System.Management;

namespace DE
{
    public enum visualState
    {   Normal,
        Progress
    }
    
    public delegate void stateChangeRequest(visualState state);

    public delegate void messageSender(String message);
    public delegate void messageDelegate(object sender, String message);

    public struct reportSummary
    {
        public int unsyncedFiles;
        public int syncedFiles;

        public string reportFileName;
    }

    /// <summary>
    /// Being a struct, each assignment or by-value argument carries its own copy of every option.
    /// </summary>
    public struct ProgramOptions
    {
        public bool    TryHard;
        public bool    CorrectDrift;
        public bool    LevelAudio;        
        public bool    UsingExistingTemp;
        public bool    ReplaceAudio;
    
        public bool    ChronoOrder;

        public bool LimitBitResolution;
        public bool EnableMultiProcessors;

        public int OutputDirectoryFlag;
        public string OutputDirectoryString;
        public string ProjectName;        
    }

    
}
