/*
 * Maps a route path to the name of its minimised view by prefix, returning an empty string for
 * null or for any path that matches no prefix.
 */
using System;

namespace EvvovelToolbar.Services {
  public class MinimisedWindowService : IMinimisedWindowService {
    public string DetermineMinimisedPath(string path) {
      string minimisedPath = "";
      // The first matching prefix wins, so /messages/42 gives messages, /set-room-name gives
      // call-patient and /settings gives an empty string.
      if (path != null && path.StartsWith(@"/outbound")) {
        minimisedPath = "outbound";
      } else if (path != null && path.StartsWith(@"/messages")) {
        minimisedPath = "messages";
      } else if (path != null && (path.StartsWith(@"/call-patient") || path.StartsWith(@"/set-room-name"))) {
        minimisedPath = "call-patient";
      } else if (path != null && (path.StartsWith(@"/video-chat") || path.StartsWith(@"/find-patient") || path.StartsWith(@"/select-patient") || path.StartsWith(@"/current-patient"))) {
        minimisedPath = "video-call";
      }
      return minimisedPath;
    }
  }
}
