/*
 * Checks CodecProfileLookup's static answers: the sample rates each AAC profile supports, the
 * bitrate list for a profile at a given rate, and the mapping from profiles to FDK AAC modes. It
 * also checks the exceptions thrown for rates and profiles the lookup has no entry for.
 * AACPlusStereo must give both HEv1's mode and HEv1's bitrates.
 */
using System;
using CleanStreamPrototypes;
using FDKAAC;
using Xunit;

namespace CleanStream.Tests.Prototypes
{
    public class CodecProfileLookupTests
    {
        // Job 7: sample rates and bitrate range of each profile.
        [Fact]
        public void AnswersSampleRatesAndBitrateRanges()
        {
            Assert.Equal(new[] { 32000, 44100, 48000, 96000 }, CodecProfileLookup.GetSupportedSampleRates(CodecProfile.HEv1));
            Assert.Equal(new[] { 22050, 24000, 32000, 44100, 48000 }, CodecProfileLookup.GetSupportedSampleRates(CodecProfile.HEv2));
            Assert.Contains(44100, CodecProfileLookup.GetSupportedSampleRates(CodecProfile.LC));

            // Only the two ends of the LC list at 48000 Hz, 64000 and 576000, are fixed; the HEv2
            // and HEv1 lists are compared whole.
            int[] lc48 = CodecProfileLookup.GetMinMaxBitrates(CodecProfile.LC, 48000);
            Assert.Equal(64000, lc48[0]);
            Assert.Equal(576000, lc48[lc48.Length - 1]);
            Assert.Equal(new[] { 8000, 12000 }, CodecProfileLookup.GetMinMaxBitrates(CodecProfile.HEv2, 22050));
            Assert.Equal(new[] { 96000, 104000, 112000, 120000, 128000 }, CodecProfileLookup.GetMinMaxBitrates(CodecProfile.HEv1, 96000));
            // AAC+ stereo is HE-AAC v1.
            Assert.Equal(AACModes.AACModes_HEv1, CodecProfileLookup.ProfileToFDKMode(CodecProfile.AACPlusStereo));
            Assert.Equal(CodecProfileLookup.GetMinMaxBitrates(CodecProfile.HEv1, 44100), CodecProfileLookup.GetMinMaxBitrates(CodecProfile.AACPlusStereo, 44100));
        }

        [Fact]
        public void RefusesRatesAndProfilesItHasNoEntryFor()
        {
            // xUnit's Assert.Throws demands the exact type, so an unknown rate must give
            // ArgumentException itself, while unknown or unmapped profiles must give
            // ArgumentOutOfRangeException.
            Assert.Throws<ArgumentException>(() => CodecProfileLookup.GetMinMaxBitrates(CodecProfile.HEv2, 16000));
            Assert.Throws<ArgumentOutOfRangeException>(() => CodecProfileLookup.GetSupportedSampleRates(CodecProfile.undefined));
            Assert.Throws<ArgumentOutOfRangeException>(() => CodecProfileLookup.ProfileToFDKMode(CodecProfile.MP3));
        }
    }
}
