// Plain stand-in for SpeechLib.SpVoice, the SAPI text-to-speech COM class (Windows only). The captcha
// creates one and sets its Rate; it never speaks through it (speech happens in the browser).
namespace SpeechLib
{
    public class SpVoice
    {
        public int Rate { get; set; }
    }
}
