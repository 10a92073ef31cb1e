/// <summary>
/// Members take 0 to 5 in declaration order and only Unknown is pinned to -1, so inserting a member
/// shifts later values.
/// </summary>
public enum GpsServiceState : int
{
  /// <summary>
  /// The service is not running
  /// </summary>
  Off,
  /// <summary>
  /// The service is on
  /// </summary>
  On,
  /// <summary>
  /// The service is starting
  /// </summary>
  StartingUp,
  /// <summary>
  /// The service is shutting down
  /// </summary>
  ShuttingDown,
  /// <summary>
  /// The service is unloading
  /// </summary>
  Unloading,
  /// <summary>
  /// The service state cannot be determined
  /// </summary>
  Uninitialized,
  /// <summary>
  /// The service state could not be read
  /// </summary>
  Unknown = -1
}
