/// <summary>
/// Builds a greeting string that names the machine running this code.
/// </summary>
public static class Script
{
    public static object Main() { return "Hello from " + System.Environment.MachineName; }
}
