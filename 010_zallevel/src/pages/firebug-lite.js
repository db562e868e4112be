// Blank placeholder for the Firebug Lite debugging script, which is not part of this source.
