/*
 * Holds three private static predicates over survivors; each stays null until assigned.
 */
using System;
using Tortevik;

public partial class CoreFunctions
{
    private static Func<SurvivorManager.Survivor, bool> gel;

    private static Func<SurvivorManager.Survivor, bool> med;

    private static Func<SurvivorManager.Survivor, bool> tools;
}
