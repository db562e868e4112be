/*
 * Tracks status text and a connected flag for two links, Evvovel and the clinical system, and
 * raises update, fail and success events for each. Each fail method takes a message, and
 * EvvovelFailStatus also takes an overrideAttempts flag. SetClinicalSystem takes a
 * ClinicalSystemId, while ClinicalProgressStatus and ConfigMissingStatus take no arguments.
 */
using System;
using TalmeFen.Config;

namespace TalmeFen
{
    public interface IStatusService
    {
        event EventHandler<string> EvvovelStatusUpdate;
        event EventHandler<string> ClinicalStatusUpdate;
        event EventHandler ClinicalFail;
        event EventHandler ClinicalSuccess;
        event EventHandler EvvovelFail;
        event EventHandler EvvovelSuccess;
        string EvvovelStatus { get; set; }
        string ClinicalStatus { get; set; }
        bool EvvovelConnected { get; set; }
        bool ClinicalConnected { get; set; }
        void EvvovelFailStatus(string entry, bool overrideAttempts = false);
        void EvvovelSuccessStatus();
        void ClinicalFailStatus(string entry);
        void ClinicalSuccessStatus();
        void ClinicalProgressStatus();
        void SetClinicalSystem(ClinicalSystemId id);
        void ConfigMissingStatus();
    }
}
