rem Placeholder for the add-in's scripts (_install, _reg_machine, _uninstall, _delete_edge_runtime), written elsewhere.
