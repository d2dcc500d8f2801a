/*
 * Formats each message with a timestamp and level tag, then under one lock prints it to the
 * console, keeps it in an in-memory list capped at MaxEntries by dropping the oldest, and appends
 * it to LogFilePath when file logging is on. Every level method goes through Write, and GetEntries
 * returns a copy taken under the same lock.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Nexus.Logging;

internal class LogEntry
{
  public DateTime Timestamp { get; set; }
  public string Level { get; set; } = "INFO";
  public string Message { get; set; } = "";
  public string Formatted { get; set; } = "";
}

internal static class Log
{
  private static readonly object _lock = new();
  private static readonly List<LogEntry> entries = new();

  public static bool EnableFileLogging = true;
  public static string LogFilePath = "log.txt";
  public static int MaxEntries = 500;

  private static void Write(string level, string message)
  {
    string formatted = $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] [{level}] {message}";

    lock (_lock)
    {
      Console.WriteLine(formatted);
      entries.Add(new LogEntry
      {
        Timestamp = DateTime.Now,
        Level = level,
        Message = message,
        Formatted = formatted
      });
      // A MaxEntries of 0 or less empties the list after every add; with 500, adding a 501st entry
      // drops the first.
      while (entries.Count > MaxEntries)
      {
        entries.RemoveAt(0);
      }

      if (EnableFileLogging)
      {
        File.AppendAllText(LogFilePath, formatted + Environment.NewLine);
      }
    }
  }

  public static void Info(string message)
  {
    Write("INFO", message);
  }

  /// <summary>
  /// Also hands the caller a line in the same format as the one written, for display elsewhere.
  /// </summary>
  public static void Info(string message, ref string tochange)
  {
    string formatted = $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] [INFO] {message}";
    Write("INFO", message);
    tochange = formatted;
  }
  public static void Lua(string message)
  {
    Write("LUA", message);
  }

  public static void Warn(string message)
  {
    Write("WARN", message);
  }

  public static void Error(string message)
  {
    Write("ERROR", message);
  }

  public static void Debug(string message)
  {
    Write("DEBUG", message);
  }

  public static LogEntry[] GetEntries()
  {
    lock (_lock)
    {
      return entries.ToArray();
    }
  }

  public static void Clear()
  {
    lock (_lock)
    {
      entries.Clear();
    }
  }
}
