using System;

namespace ZenroRo.WellaVan.Designer
{
  // Ceiling should be All and all day-specific values should be power of two up to the ceiling
  [Serializable]
  [Flags]
  public enum ScheduleDays
  {
    None = 0,
    Sunday = 1,
    Monday = 2,
    Tuesday = 4,
    Wednesday = 8,
    Thursday = 16,
    Friday = 32,
    Saturday = 64,
    /// <summary>
    /// All is 127, the seven day bits together.
    /// </summary>
    All = 127
  }

  [Serializable]
  public enum ArrowSource
  {
    Travel = 0,
    Arrival = 1
  }

  [Serializable]
  [Flags]
  public enum LiveDataKind
  {
    None = 0,
    Traffic = 1,
    Stock = 2,
    /// <summary>
    /// Destination sets two bits (value 24), so testing it with HasFlag needs both bits set.
    /// </summary>
    Destination = 8 | 16
  }

  [Serializable]
  [Flags]
  public enum ValidDirections
  {
    None = 0,
    Down = 1,
    Up = 2,
    /// <summary>
    /// Both is 3.
    /// </summary>
    Both = Down | Up
  }

  [Serializable]
  [Flags]
  public enum DesignFontStyle
  {
    Normal = 0,
    Bold = 1,
    Italic = 2,
    Underline = 4
  }
}
