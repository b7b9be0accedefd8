/*
 * Holds DropDeadDate, which is set to DateTime.MaxValue.
 */
using System;

static class GlobalConstants
{
    public static readonly DateTime DropDeadDate = DateTime.MaxValue;
}
