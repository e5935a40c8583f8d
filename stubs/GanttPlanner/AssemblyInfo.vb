' Stand-in for the Gantt planner (GanttPlanner / CarolLib): not the real library, only what TORRANOR's files call.
<Assembly: System.Reflection.AssemblyTitle("Stand-in for the Gantt planner (GanttPlanner / CarolLib)")>
