' The add-in is one per process (VSTO's Globals) and its prompts are modal: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
