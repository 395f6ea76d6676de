// Example caller of the spell checker: loads a word list file and checks one sentence.
// Usage: mono SpellCheckExample.exe [wordlist] "sentence"
using System;
using System.IO;
using Pelrorix.SpellChecker;

static class Program
{
    static void Main(string[] args)
    {
        string list = args.Length > 1 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "words.txt");
        string sentence = args.Length > 0 ? args[args.Length - 1] : "The quick brwn fox jumpd over the lazy dog";
        var sp = new SpellChk(list);
        sp.loadLexicon();
        Console.WriteLine("Words loaded: " + sp.getWordListWordCount());
        foreach (string item in sp.doSpellChk(sentence))
            Console.WriteLine(item);
    }
}
