SELECT pm_create_project_table('{0}', $pmcols${1}$pmcols$, $pmidx${2}$pmidx$, $pmhist${3}$pmhist$, $pmhcols${4}$pmhcols$, {8});
