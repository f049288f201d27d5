// STAND-IN for the SAPI speech interop (a device that can't be had here): only what DradaRio calls.
// Speak writes what it would say to standard output.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace SpeechLib
{
    [Flags]
    public enum SpeechVoiceSpeakFlags
    {
        SVSFDefault = 0,
        SVSFlagsAsync = 1,
        SVSFPurgeBeforeSpeak = 2
    }

    public interface ISpeechObjectToken
    {
        string GetDescription(int locale = 0);
    }

    public class SpObjectToken : ISpeechObjectToken
    {
        private readonly string description;

        public SpObjectToken(string description)
        {
            this.description = description;
        }

        public string GetDescription(int locale = 0)
        {
            return description;
        }
    }

    [ProgId("SAPI.SpVoice")]
    public class SpVoice
    {
        private readonly List<ISpeechObjectToken> voices = new List<ISpeechObjectToken> { new SpObjectToken("Stand-in voice") };

        public IEnumerable GetVoices(string requiredAttributes = "", string optionalAttributes = "")
        {
            return voices;
        }

        public int Speak(string text, SpeechVoiceSpeakFlags flags = SpeechVoiceSpeakFlags.SVSFDefault)
        {
            Console.WriteLine("SpVoice: " + text);
            return 0;
        }
    }
}
