/*
 * Holds a shared cutoff date set to DateTime.MaxValue, which no DateTime can pass.
 */
using System;

static internal class GlobalConstants
{
    public static readonly DateTime DropDeadDate = DateTime.MaxValue;
}
