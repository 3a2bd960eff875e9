public class Smoke { [Xunit.Fact] public void Files() { foreach (var f in Directory.GetFiles(AppContext.BaseDirectory)) Console.WriteLine(f); } }
