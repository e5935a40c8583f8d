-- Host table that part 003 (TORRANOR.Module.WI) reads: the values that the automatic data collection logs per measuring point (ade.LogValues).
CREATE TABLE ade.LogValues (SourceId INT, NodeId INT, ValueInt INT, LogTime DATETIME);
