// Stand-in for the running-object table and for the VB runtime members that fail on this machine
// (GetObject with a class name, ChDrive): found by Visual Basic's name lookup before the
// Microsoft.VisualBasic import, so the unchanged calls reach them.
using System;
using System.Collections.Generic;
using Microsoft.VisualBasic.CompilerServices;

/// <summary>Programs that run, by ProgId, as the running-object table holds them.</summary>
public static class RunningObjects
{
    static readonly Dictionary<string, object> running = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

    public static void Register(string progId, object instance) => running[progId] = instance;

    public static void Revoke(string progId, object instance)
    {
        if (running.TryGetValue(progId, out var o) && o == instance) running.Remove(progId);
    }

    public static bool TryGet(string progId, out object instance) => running.TryGetValue(progId, out instance);
}

[StandardModule]
public static class Interaction
{
    /// <summary>GetObject(, Class) attaches to the running program; it fails as VB's does when none runs.</summary>
    public static object GetObject(string PathName = null, string Class = null)
    {
        if (PathName == null && Class != null && RunningObjects.TryGet(Class, out var app)) return app;
        if (PathName == null) throw new Exception("Cannot create ActiveX component.");
        return Microsoft.VisualBasic.Interaction.GetObject(PathName, Class);
    }
}

[StandardModule]
public static class FileSystem
{
    /// <summary>A path with no drive letter names the one root this machine has: nothing to change.</summary>
    public static void ChDrive(string Drive)
    {
        if (Drive.Length > 1 && Drive[1] == ':') Microsoft.VisualBasic.FileSystem.ChDrive(Drive);
    }
}
