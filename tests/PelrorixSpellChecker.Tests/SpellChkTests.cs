using System.IO;
using Pelrorix.SpellChecker;
using Xunit;

public class SpellChkTests
{
    [Fact]
    public void LoadsWordListAndSuggestsForMisspeltWord()
    {
        string path = Path.GetTempFileName();
        File.WriteAllLines(path, new[] { "hello", "world", "help", "spelling", "Paris" });
        try
        {
            var sp = new SpellChk(path);
            sp.loadLexicon();
            var result = sp.doSpellChk("Hello wurld, this speling in Paris");
            Assert.Contains("wurld~world", result.ToArray());
            Assert.Contains("speling~spelling", result.ToArray());
            // Known words, also one stored capitalised, and words with no soundex group are not reported.
            Assert.Equal(2, result.Count);
        }
        finally { File.Delete(path); }
    }
}
