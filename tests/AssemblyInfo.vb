' Tests share the server lists of modLibMailGlobals and one local Maildir, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
