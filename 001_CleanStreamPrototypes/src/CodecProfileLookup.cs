/*
 * Answers three static questions about an audio codec profile: which FDKAAC encoder mode it uses,
 * which sample rates it accepts and which bitrates it allows at a given rate. Only HEv1,
 * AACPlusStereo, HEv2 and LC are handled, and every other profile makes each lookup throw
 * ArgumentOutOfRangeException. GetMinMaxBitrates first calls GetSupportedSampleRates to check the
 * rate, so the rate lists and the bitrate switch cases must be kept in step. No state is shared,
 * and calls may come in any order.
 */
using FDKAAC;
using System;
using System.Linq;

namespace CleanStreamPrototypes
{
    public enum CodecProfile
    {
        HEv1,
        HEv2,
        LC,
        /// <summary>
        /// AAC+ (HE-AAC v1) in stereo: looked up as HEv1.
        /// </summary>
        AACPlusStereo,
        // The AAC members above lie between undefined and MP3: HLSEncoder tells AAC from MP3 with
        // < and >.
        MP3,
        /// <summary>
        /// An alias with the same value as MP3 (4), so a switch case or comparison for either name
        /// matches both. MP3Stereo takes 5 and unknown takes 6. Inserting a member above here
        /// shifts those values and can break the ordering that HLSEncoder relies on.
        /// </summary>
        mp3 = MP3,
        MP3Stereo,
        unknown,
        /// <summary>
        /// Has no case in any switch here, so passing it to any lookup throws
        /// ArgumentOutOfRangeException. HEv1, HEv2 and LC keep their implicit values 0, 1 and 2.
        /// </summary>
        undefined = -1,
    }

    public class CodecProfileLookup
    {
        /// <summary>
        /// AACPlusStereo shares the HEv1 case, so both return the same encoder mode and cannot be
        /// told apart downstream.
        /// </summary>
        public static AACModes ProfileToFDKMode(CodecProfile profile)
        {
            switch (profile)
            {
                case CodecProfile.HEv1:
                case CodecProfile.AACPlusStereo:
                    return AACModes.AACModes_HEv1;
                case CodecProfile.HEv2:
                    return AACModes.AACModes_HEv2;
                case CodecProfile.LC:
                    return AACModes.AACModes_LC;
                default:
                    throw new ArgumentOutOfRangeException("Invalid Profile selected");
            }
        }

        /// <summary>
        /// Each call returns a newly allocated array, so a caller can change the result without
        /// affecting later calls. A rate missing from a profile's list is rejected by
        /// GetMinMaxBitrates even if another profile accepts it. For example, HEv2 at 96000 is
        /// rejected, while HEv1 accepts it.
        /// </summary>
        public static int[] GetSupportedSampleRates(CodecProfile profile)
        {
            switch (profile)
            {
                case CodecProfile.HEv1:
                case CodecProfile.AACPlusStereo:
                    return new int[] { 32000, 44100, 48000, 96000 };
                case CodecProfile.HEv2:
                    return new int[] { 22050, 24000, 32000, 44100, 48000 };
                case CodecProfile.LC:
                    return new int[] { 8000, 12000, 16000, 22050, 24000, 32000, 44100, 48000, 88200, 96000 };
                default:
                    throw new ArgumentOutOfRangeException("Invalid Profile selected");
            }
        }

        /// <summary>
        /// Checks run in a fixed order. An unhandled profile throws ArgumentOutOfRangeException
        /// from GetSupportedSampleRates before the rate is looked at. A handled profile with an
        /// unlisted rate throws ArgumentException. For example, LC at 11025 throws
        /// ArgumentException.
        /// </summary>
        public static int[] GetMinMaxBitrates(CodecProfile profile, int sampleRate)
        {
            //returns in COMPLETE BITRATES (not per-channel). Multiply by number of channels for custom bitrates.
            //Returns an enumeration of all available rates

            if (!GetSupportedSampleRates(profile).Contains(sampleRate))
                throw new ArgumentException("Sample rate not supported for profile");

            // Every list is ascending, so the first element is the minimum and the last is the
            // maximum. For example, LC at 44100 gives 96000 as the minimum and 512000 as the
            // maximum, in steps of 8000.
            switch (profile)
            {
                case CodecProfile.HEv1:
                case CodecProfile.AACPlusStereo:
                    // AACPlusStereo uses the same table as HEv1. At 96000 the range starts at
                    // 96000 instead of 16000.
                    switch (sampleRate)
                    {
                        case 32000:
                            return new int[] { 16000, 24000, 32000, 40000, 48000, 56000, 64000, 72000, 80000, 88000, 96000, 104000, 112000, 120000, 128000 };
                        case 44100:
                            return new int[] { 16000, 24000, 32000, 40000, 48000, 56000, 64000, 72000, 80000, 88000, 96000 };
                        case 48000:
                            return new int[] { 16000, 24000, 32000, 40000, 48000, 56000, 64000, 72000, 80000, 88000, 96000, 104000, 112000, 120000, 128000 };
                        case 96000:
                            return new int[] { 96000, 104000, 112000, 120000, 128000 };
                    }
                    // The break is reached only if a rate listed for HEv1 lacks a case here.
                    // Control then falls to the final throw.
                    break;
                case CodecProfile.HEv2:
                    // At 22050 and 24000 HEv2 allows only 8000 and 12000.
                    switch (sampleRate)
                    {
                        case 22050:
                            return new int[] { 8000, 12000 };
                        case 24000:
                            return new int[] { 8000, 12000 };
                        case 32000:
                            return new int[] { 12000, 16000, 20000, 24000, 32000, 40000, 48000, 56000, 64000 };
                        case 44100:
                            return new int[] { 20000, 24000, 32000, 40000, 48000, 56000, 64000 };
                        case 48000:
                            return new int[] { 20000, 24000, 32000, 40000, 48000, 56000, 64000 };
                    }
                    break;
                case CodecProfile.LC:
                    // At most rates LC lists every multiple of 8000 between the two bounds. At
                    // 48000 that is 64000 through 576000, which is 65 entries.
                    switch (sampleRate)
                    {
                        case 8000:
                            return new int[] { 16000, 20000 };
                        case 12000:
                            return new int[] { 16000, 20000 };
                        case 16000:
                            return new int[] { 16000, 32000 };
                        case 22050:
                            return new int[] { 32000 };
                        case 24000:
                            return new int[] { 32000 };
                        case 32000:
                            return new int[] {
                                40000, 48000, 56000, 64000, 72000, 80000, 88000, 96000, 104000, 112000, 120000,
                                128000, 136000, 144000, 152000, 160000, 168000, 176000, 184000, 192000, 200000,
                                208000, 216000, 224000, 232000, 240000, 248000, 256000, 264000, 272000, 280000,
                                288000, 296000, 304000, 312000, 320000, 328000, 336000, 344000, 352000, 360000,
                                368000, 376000, 384000 };
                        case 44100:
                            return new int[] {
                                96000, 104000, 112000, 120000, 128000, 136000, 144000, 152000, 160000, 168000,
                                176000, 184000, 192000, 200000, 208000, 216000, 224000, 232000, 240000, 248000,
                                256000, 264000, 272000, 280000, 288000, 296000, 304000, 312000, 320000, 328000,
                                336000, 344000, 352000, 360000, 368000, 376000, 384000, 392000, 400000, 408000,
                                416000, 424000, 432000, 440000, 448000, 456000, 464000, 472000, 480000, 488000,
                                496000, 504000, 512000 };
                        case 48000:
                            return new int[] {
                                64000, 72000, 80000, 88000, 96000, 104000, 112000, 120000, 128000, 136000, 144000,
                                152000, 160000, 168000, 176000, 184000, 192000, 200000, 208000, 216000, 224000,
                                232000, 240000, 248000, 256000, 264000, 272000, 280000, 288000, 296000, 304000,
                                312000, 320000, 328000, 336000, 344000, 352000, 360000, 368000, 376000, 384000,
                                392000, 400000, 408000, 416000, 424000, 432000, 440000, 448000, 456000, 464000,
                                472000, 480000, 488000, 496000, 504000, 512000, 520000, 528000, 536000, 544000,
                                552000, 560000, 568000, 576000 };
                        // At 88200 only a single bitrate is allowed, so the minimum and maximum
                        // are both 576000.
                        case 88200:
                            return new int[] { 576000 };
                        case 96000:
                            return new int[] {
                                256000, 264000, 272000, 280000, 288000, 296000, 304000, 312000, 320000, 328000,
                                336000, 344000, 352000, 360000, 368000, 376000, 384000, 392000, 400000, 408000,
                                416000, 424000, 432000, 440000, 448000, 456000, 464000, 472000, 480000, 488000,
                                496000, 504000, 512000, 520000, 528000, 536000, 544000, 552000, 560000, 568000,
                                576000 };
                    }
                    break;
            }
            // Reached only when a rate passes the supported-rate check but has no case in the
            // matching inner switch. With the current lists, every supported rate has a case.
            throw new ArgumentOutOfRangeException("wtf");
        }
    }
}
